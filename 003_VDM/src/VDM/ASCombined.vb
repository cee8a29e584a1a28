' Holds the settings for a combined export: target folder, file name, date stamping of that name
' and an on/off switch. It also has four independent flags named Details, Summary, Pivot and
' Chart, an ordering list and a grid lines switch. Unlike the chart, gauge and summary settings,
' it holds no per-format option objects. As a result, Clone only has to give the copy its own
' ordering list.
Namespace VDM
Public Class ASCombined
    Private _ExportLocation As String
    Private _FileName As String
    Private _DateFormat As String
    Private _AddDateAfter As Boolean
    Private _AddDateBefore As Boolean
    Private _Enabled As Boolean
    Private _Details As Boolean
    Private _Summary As Boolean
    Private _Pivot As Boolean
    Private _Chart As Boolean
    ''' <summary>
    ''' Backs the Order property and starts as an empty list, so Order is not Nothing unless a
    ''' caller sets it to Nothing.
    ''' </summary>
    Private _ArrangeBy As List(Of String) = New List(Of String)
    ''' <summary>
    ''' FName and FileName are separate fields; setting one leaves the other unchanged.
    ''' </summary>
    Private _FName As String
    Private _ShowGridLines As Boolean
    Public Property ShowGridLines() As Boolean
        Get
            Return _ShowGridLines
        End Get
        Set(ByVal value As Boolean)
            _ShowGridLines = value
        End Set
    End Property
    ''' <summary>
    ''' The clone gets its own copy of the Order list, so adding or removing items through one
    ''' does not show in the other.
    ''' </summary>
    Public Function Clone() As ASCombined
        Dim t As ASCombined = MemberwiseClone()
        ' When _ArrangeBy is Nothing, the copy keeps Nothing as well; the strings inside the new
        ' list are shared, which is harmless because strings cannot change.
        If _ArrangeBy IsNot Nothing Then t._ArrangeBy = New List(Of String)(_ArrangeBy)
        Return t
    End Function
    Public Overrides Function ToString() As String
        ' The empty string replaces the default type name wherever the object is shown as text,
        ' such as a property grid value cell.
        Return ""
    End Function
    Public Property FName() As String
        Get
            Return _FName
        End Get
        Set(ByVal value As String)
            _FName = value
        End Set
    End Property
    Public Property Enabled() As Boolean
        Get
            Return _Enabled
        End Get
        Set(ByVal value As Boolean)
            _Enabled = value
        End Set
    End Property
    ''' <summary>
    ''' The getter hands out the stored list itself, so a caller that adds to it changes this
    ''' object; the setter keeps the caller's list without copying it.
    ''' </summary>
    Public Property Order() As List(Of String)
        Get
            Return _ArrangeBy
        End Get
        Set(ByVal value As List(Of String))
            _ArrangeBy = value
        End Set
    End Property
    Public Property Details() As Boolean
        Get
            Return _Details
        End Get
        Set(ByVal value As Boolean)
            _Details = value
        End Set
    End Property
    Public Property Summary() As Boolean
        Get
            Return _Summary
        End Get
        Set(ByVal value As Boolean)
            _Summary = value
        End Set
    End Property
    Public Property Pivot() As Boolean
        Get
            Return _Pivot
        End Get
        Set(ByVal value As Boolean)
            _Pivot = value
        End Set
    End Property
    Public Property Chart() As Boolean
        Get
            Return _Chart
        End Get
        Set(ByVal value As Boolean)
            _Chart = value
        End Set
    End Property
    <System.ComponentModel.DisplayName("Add Date Format Before File Name")>
    Public Property AddDateBefore() As Boolean
        Get
            Return _AddDateBefore
        End Get
        Set(ByVal value As Boolean)
            _AddDateBefore = value
        End Set
    End Property
    ''' <summary>
    ''' Independent of AddDateBefore; both can be True together.
    ''' </summary>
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
    ''' The DevExpress format string editor offers formats in a property grid; the string is stored
    ''' unchecked.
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
    ''' FolderNameEditor opens a folder browser in the property grid; the path is kept as plain
    ''' text.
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
End Class
End Namespace
