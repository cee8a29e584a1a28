' Stands in for DevExpress DevExpress.Utils: appearances, image collections, tool tips, context buttons, HTML content and the shared enums.
Imports System.ComponentModel

Namespace DevExpress.Utils

    ''' <summary>When a grid cell opens its editor.</summary>
    Public Enum EditorShowMode
        [Default]
        MouseDown
        MouseUp
        Click
        MouseDownFocused
        DoubleClick
    End Enum

    Public Enum DefaultBoolean
        [True] = 0
        [False] = 1
        [Default] = 2
    End Enum

    Public Enum HorzAlignment
        [Default]
        Near
        Center
        Far
    End Enum

    Public Enum VertAlignment
        [Default]
        Top
        Center
        Bottom
    End Enum

    Public Enum WordWrap
        [Default]
        Wrap
        NoWrap
    End Enum

    Public Enum Trimming
        [Default]
        None
        Character
        Word
        EllipsisCharacter
        EllipsisWord
        EllipsisPath
    End Enum

    Public Enum FormatType
        None
        Numeric
        DateTime
        Custom
    End Enum

    Public Enum ToolTipAnchor
        [Default]
        [Object]
        Cursor
    End Enum

    Public Enum Locations
        [Default]
        Top
        Bottom
        Left
        Right
    End Enum

    Public Class TextOptions
        Public Property HAlignment As HorzAlignment
        Public Property VAlignment As VertAlignment
        Public Property WordWrap As WordWrap
        Public Property Trimming As Trimming
        Public Property HotkeyPrefix As Integer
    End Class

    Public Class AppearanceOptions
        Public Property UseFont As Boolean
        Public Property UseForeColor As Boolean
        Public Property UseBackColor As Boolean
        Public Property UseBorderColor As Boolean
        Public Property UseTextOptions As Boolean
        Public Property UseImage As Boolean
    End Class

    ''' Colours and font a control or item is drawn with; controls that own one read it when they paint.
    Public Class AppearanceObject
        Private _font As Font
        Private _fore As Color = Color.Empty
        Private _back As Color = Color.Empty
        Public Event Changed As EventHandler
        Public ReadOnly Property Options As New AppearanceOptions()
        Public ReadOnly Property TextOptions As New TextOptions()
        Public Property BackColor2 As Color
        Public Property BorderColor As Color
        Public Property Image As Image
        Public Property GradientMode As Drawing2D.LinearGradientMode
        Public Property FontSizeDelta As Integer
        Public Property ImageIndex As Integer = -1
        Public Property ImageList As Object
        ''' <summary>
        ''' Does nothing in this stub, so each setter between BeginUpdate and EndUpdate raises
        ''' Changed at once, whereas DevExpress holds the notifications until EndUpdate.
        ''' </summary>
        Public Sub BeginUpdate()
        End Sub
        Public Sub EndUpdate()
            OnChanged()
        End Sub
        Public Property FontStyleDelta As FontStyle
        ''' <summary>
        ''' FontSizeDelta and FontStyleDelta are never applied here: the getter returns the set font
        ''' or Control.DefaultFont as it is, while DevExpress enlarges it or restyles it by those
        ''' deltas.
        ''' </summary>
        Public Property Font As Font
            Get
                Return If(_font, Control.DefaultFont)
            End Get
            Set(value As Font)
                _font = value : Options.UseFont = value IsNot Nothing : OnChanged()
            End Set
        End Property
        Public Property ForeColor As Color
            Get
                Return _fore
            End Get
            Set(value As Color)
                _fore = value : Options.UseForeColor = Not value.IsEmpty : OnChanged()
            End Set
        End Property
        Public Property BackColor As Color
            Get
                Return _back
            End Get
            Set(value As Color)
                _back = value : Options.UseBackColor = Not value.IsEmpty : OnChanged()
            End Set
        End Property
        ''' <summary>
        ''' Copies only font, colours, BackColor2, BorderColor and Image; Options, TextOptions and
        ''' GradientMode stay as they were, whereas DevExpress Assign copies them too.
        ''' </summary>
        Public Sub Assign(source As AppearanceObject)
            If source Is Nothing Then Return
            _font = source._font : _fore = source._fore : _back = source._back
            BackColor2 = source.BackColor2 : BorderColor = source.BorderColor : Image = source.Image
            OnChanged()
        End Sub
        ''' <summary>
        ''' Options flags stay as they were, so UseFont, UseForeColor and UseBackColor may stay True
        ''' after the values are cleared, unlike DevExpress Reset.
        ''' </summary>
        Public Sub Reset()
            _font = Nothing : _fore = Color.Empty : _back = Color.Empty : OnChanged()
        End Sub
        Protected Sub OnChanged()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
        ''' Puts the set font and colours on a control.
        Friend Sub ApplyTo(c As Control)
            If _font IsNot Nothing Then c.Font = _font
            If Not _fore.IsEmpty Then c.ForeColor = _fore
            If Not _back.IsEmpty Then c.BackColor = _back
        End Sub
        Friend Sub Bind(c As Control)
            AddHandler Changed, Sub() ApplyTo(c)
        End Sub
    End Class

    Public Class SerializableAppearanceObject
        Inherits AppearanceObject
    End Class

    ''' The images of an ImageCollection as kept in a resource file. The program's images are missing, so a
    ''' resource holds only the number of blank placeholder images it stands for (as text, e.g. "34").
    <Serializable, TypeConverter(GetType(ImageCollectionStreamerConverter))>
    Public Class ImageCollectionStreamer
        Public Property Count As Integer
    End Class

    Public Class ImageCollectionStreamerConverter
        Inherits TypeConverter
        Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
            Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
        End Function
        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As Globalization.CultureInfo, value As Object) As Object
            If TypeOf value Is String Then Return New ImageCollectionStreamer With {.Count = Integer.Parse(CStr(value), Globalization.CultureInfo.InvariantCulture)}
            Return MyBase.ConvertFrom(context, culture, value)
        End Function
    End Class

    Public Class KeyShortcut
        Public Sub New()
        End Sub
        Public Sub New(key As Keys)
            Me.Key = key
        End Sub
        Public ReadOnly Property Key As Keys
        Public ReadOnly Property IsExist As Boolean
            Get
                Return Key <> Keys.None
            End Get
        End Property
        Public Shared ReadOnly Property Empty As New KeyShortcut()
    End Class

    Public Class AppearanceDefault
        Inherits AppearanceObject
    End Class

    Public Class FormatInfo
        Public Property FormatType As FormatType
        Public Property FormatString As String = ""
        ''' <summary>
        ''' FormatType is ignored: any non-empty FormatString is applied even with FormatType None,
        ''' where DevExpress would not format. With a period as decimal separator, 3.5 with "N2"
        ''' gives "3.50", and with "{0:N1} kg" it gives "3.5 kg" through String.Format. Values that
        ''' are not IFormattable fall back to ToString.
        ''' </summary>
        Public Function GetDisplayText(value As Object) As String
            If value Is Nothing OrElse IsDBNull(value) Then Return ""
            If FormatString <> "" AndAlso TypeOf value Is IFormattable Then
                Dim f = FormatString
                Return If(f.Contains("{"), String.Format(f, value), DirectCast(value, IFormattable).ToString(f, Nothing))
            End If
            Return value.ToString()
        End Function
    End Class

    ''' A list of images kept by index and by name.
    Public Class ImageCollection
        Inherits Component
        Implements ISupportInitialize
        Private ReadOnly _list As New ImageList()
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            container?.Add(Me)
        End Sub
        Public Property ImageSize As Size
            Get
                Return _list.ImageSize
            End Get
            Set(value As Size)
                _list.ImageSize = value
            End Set
        End Property
        Private _stream As Object
        Public Property ImageStream As Object
            Get
                Return _stream
            End Get
            Set(value As Object)
                _stream = value
                Dim streamer = TryCast(value, ImageCollectionStreamer)
                If streamer Is Nothing Then Return
                For i = 1 To streamer.Count
                    _list.Images.Add(New Bitmap(Math.Max(1, ImageSize.Width), Math.Max(1, ImageSize.Height)))
                Next
            End Set
        End Property
        Public Property TransparentColor As Color
        Public ReadOnly Property Images As ImageList.ImageCollection
            Get
                Return _list.Images
            End Get
        End Property
        Public ReadOnly Property ImageList As ImageList
            Get
                Return _list
            End Get
        End Property
        ''' <summary>
        ''' The path and index are ignored: the image always goes at the end under the given name,
        ''' whereas DevExpress inserts it at the index.
        ''' </summary>
        Public Sub InsertGalleryImage(name As String, path As String, img As Image, index As Integer)
            If img Is Nothing Then img = New Bitmap(Math.Max(1, ImageSize.Width), Math.Max(1, ImageSize.Height))
            _list.Images.Add(name, img)
        End Sub
        Public Sub AddImage(img As Image)
            _list.Images.Add(img)
        End Sub
        Public Sub AddImage(img As Image, key As String)
            _list.Images.Add(key, img)
        End Sub
        Default Public ReadOnly Property Item(index As Integer) As Image
            Get
                Return _list.Images(index)
            End Get
        End Property
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    ''' SVG images by name; each is drawn as a blank placeholder bitmap where a picture is needed.
    Public Class SvgImageCollection
        Inherits Component
        Implements System.ComponentModel.ISupportInitialize
        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
        Private ReadOnly _items As New List(Of KeyValuePair(Of String, Svg.SvgImage))
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            container?.Add(Me)
        End Sub
        Public Property ImageSize As Size = New Size(16, 16)
        Public Sub Add(name As String, image As Svg.SvgImage)
            _items.Add(New KeyValuePair(Of String, Svg.SvgImage)(name, image))
        End Sub
        Public Sub Add(name As String, resourceName As String)
            Add(name, New Svg.SvgImage())
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property
        ''' The program's images are missing: an index past the images added is a blank placeholder (as GetImage draws it).
        Default Public ReadOnly Property Item(index As Integer) As Svg.SvgImage
            Get
                Return If(index < _items.Count, _items(index).Value, New Svg.SvgImage())
            End Get
        End Property
        Default Public ReadOnly Property Item(name As String) As Svg.SvgImage
            Get
                Return _items.FirstOrDefault(Function(p) p.Key = name).Value
            End Get
        End Property
        ''' <summary>
        ''' The index is ignored; each call returns a new blank bitmap of ImageSize, or of the given
        ''' size in the overload below.
        ''' </summary>
        Public Function GetImage(index As Integer) As Image
            Return New Bitmap(ImageSize.Width, ImageSize.Height)
        End Function
        Public Function GetImage(index As Integer, size As Size) As Image
            Return New Bitmap(size.Width, size.Height)
        End Function
    End Class

    Public Class ToolTipControllerShowEventArgs
        Inherits EventArgs
        Public Property ToolTip As String
        Public Property Title As String
        Public Property SuperTip As SuperToolTip
        Public Property ToolTipType As ToolTipType
    End Class

    Public Enum ToolTipType
        [Default]
        Standard
        SuperTip
        Flyout
    End Enum

    Public Enum ToolTipLocation
        [Default]
        BottomLeft
        BottomRight
        BottomCenter
        TopLeft
        TopRight
        TopCenter
        LeftTop
        RightTop
    End Enum

    Public Class ToolTipControlInfo
        Public Sub New()
        End Sub
        Public Sub New(obj As Object, text As String)
            [Object] = obj : Me.Text = text
        End Sub
        Public Sub New(obj As Object, text As String, title As String)
            Me.New(obj, text) : Me.Title = title
        End Sub
        Public Property [Object] As Object
        Public Property Text As String
        Public Property Title As String
        Public Property SuperTip As SuperToolTip
        Public Property ToolTipType As ToolTipType
        Public Property ToolTipLocation As ToolTipLocation
    End Class

    Public Class ToolTipControllerGetActiveObjectInfoEventArgs
        Inherits EventArgs
        Public Sub New(control As Control, controlMousePosition As Point)
            SelectedControl = control : Me.ControlMousePosition = controlMousePosition
        End Sub
        Public Property Info As ToolTipControlInfo
        Public ReadOnly Property SelectedControl As Control
        Public ReadOnly Property ControlMousePosition As Point
    End Class

    Public Delegate Sub ToolTipControllerGetActiveObjectInfoEventHandler(sender As Object, e As ToolTipControllerGetActiveObjectInfoEventArgs)

    ''' Shows hints through a Windows Forms ToolTip.
    Public Class ToolTipController
        Inherits Component
        ''' <summary>
        ''' One ToolTip serves every control, so a title set by SetTitle or ShowHint stays on later
        ''' hints for all controls until it is set again.
        ''' </summary>
        Private ReadOnly _tip As New ToolTip()
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            container?.Add(Me)
        End Sub
        Public Shared ReadOnly Property DefaultController As New ToolTipController()
        Public Event GetActiveObjectInfo As ToolTipControllerGetActiveObjectInfoEventHandler
        ''' <summary>
        ''' This stub never raises BeforeShow, although DevExpress raises it before each hint.
        ''' </summary>
        Public Event BeforeShow As EventHandler(Of ToolTipControllerShowEventArgs)
        Public ReadOnly Property Appearance As New AppearanceObject()
        Public ReadOnly Property AppearanceTitle As New AppearanceObject()
        Public Property AllowHtmlText As Boolean
        Public Property ToolTipType As ToolTipType
        Public Property ToolTipLocation As ToolTipLocation
        Public Property Rounded As Boolean
        Public Property ShowBeak As Boolean
        Public Property AutoPopDelay As Integer
            Get
                Return _tip.AutoPopDelay
            End Get
            Set(value As Integer)
                _tip.AutoPopDelay = value
            End Set
        End Property
        Public Property InitialDelay As Integer
            Get
                Return _tip.InitialDelay
            End Get
            Set(value As Integer)
                _tip.InitialDelay = value
            End Set
        End Property
        Public Property ReshowDelay As Integer
            Get
                Return _tip.ReshowDelay
            End Get
            Set(value As Integer)
                _tip.ReshowDelay = value
            End Set
        End Property
        Public Property Active As Boolean
            Get
                Return _tip.Active
            End Get
            Set(value As Boolean)
                _tip.Active = value
            End Set
        End Property
        Public Sub SetToolTip(c As Control, text As String)
            _tip.SetToolTip(c, text)
        End Sub
        Public Function GetToolTip(c As Control) As String
            Return _tip.GetToolTip(c)
        End Function
        ''' <summary>
        ''' The control is ignored: the title goes on the shared ToolTip, unlike DevExpress, which
        ''' keeps a title for each control.
        ''' </summary>
        Public Sub SetTitle(c As Control, title As String)
            _tip.ToolTipTitle = title
        End Sub
        Public Sub SetSuperTip(c As Control, tip As SuperToolTip)
            If tip IsNot Nothing Then _tip.SetToolTip(c, tip.ToString())
        End Sub
        Public Sub ShowHint(info As ToolTipControlInfo)
            If info IsNot Nothing Then ShowHint(info.Text, info.Title)
        End Sub
        Public Sub ShowHint(text As String)
            ShowHint(text, Control.MousePosition)
        End Sub
        Public Sub ShowHint(text As String, title As String)
            _tip.ToolTipTitle = title : ShowHint(text)
        End Sub
        Public Sub ShowHint(text As String, location As Point)
            Dim f = Form.ActiveForm
            If f IsNot Nothing Then _tip.Show(text, f, f.PointToClient(location), 3000)
        End Sub
        ''' <summary>
        ''' The ToolTipLocation is ignored; the hint always opens just below the control's
        ''' bottom-left corner for three seconds.
        ''' </summary>
        Public Sub ShowHint(text As String, title As String, c As Control, location As ToolTipLocation)
            _tip.ToolTipTitle = title
            If c IsNot Nothing Then _tip.Show(text, c, 0, c.Height, 3000)
        End Sub
        Public Sub HideHint()
            Dim f = Form.ActiveForm
            If f IsNot Nothing Then _tip.Hide(f)
        End Sub
        ''' Asks the handlers for the hint under the mouse of a control and shows it.
        Friend Sub RaiseGetActiveObjectInfo(c As Control, p As Point)
            Dim e As New ToolTipControllerGetActiveObjectInfoEventArgs(c, p)
            RaiseEvent GetActiveObjectInfo(Me, e)
            If e.Info IsNot Nothing Then _tip.SetToolTip(c, e.Info.Text)
        End Sub
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then _tip.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public Class BaseToolTipItem
        Public Property Text As String
        Public Property Appearance As New AppearanceObject()
        Public Property Image As Image
        Public Property ImageOptions As New ToolTipItemImageOptions()
        Public Property AllowHtmlText As DefaultBoolean
        Public Property LeftIndent As Integer
        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    Public Class ToolTipItemImageOptions
        Public Property SvgImageSize As Size
        Public Property ImageScaleMode As Object
        Public Property ImageAlignment As Object
        Public Property ImageWidth As Integer
        Public Property ImageToTextDistance As Integer
        Public Property Image As Image
        Public Property SvgImage As Svg.SvgImage
        Public Property ImageIndex As Integer = -1
    End Class

    Public Class ToolTipItem
        Inherits BaseToolTipItem
    End Class

    Public Class ToolTipTitleItem
        Inherits BaseToolTipItem
    End Class

    Public Class ToolTipSeparatorItem
        Inherits BaseToolTipItem
    End Class

    Public Class ToolTipItemCollection
        Inherits List(Of BaseToolTipItem)
    End Class

    ''' A hint made of title and text items; read as plain text.
    Public Class SuperToolTip
        Public ReadOnly Property Items As New ToolTipItemCollection()
        Public Property AllowHtmlText As DefaultBoolean
        Public Property MaxWidth As Integer
        Public Property FixedTooltipWidth As Boolean
        Public Function Setup(args As SuperToolTipSetupArgs) As Object
            Items.Clear()
            If Not String.IsNullOrEmpty(args.Title.Text) Then Items.Add(args.Title)
            If Not String.IsNullOrEmpty(args.Contents.Text) Then Items.Add(args.Contents)
            If Not String.IsNullOrEmpty(args.Footer.Text) Then Items.Add(args.Footer)
            Return Nothing
        End Function
        Public Overrides Function ToString() As String
            Return String.Join(Environment.NewLine, Items.Select(Function(i) i.Text).Where(Function(t) Not String.IsNullOrEmpty(t)))
        End Function
    End Class

    Public Class SuperToolTipSetupArgs
        Public Property Title As New ToolTipTitleItem()
        Public Property Contents As New ToolTipItem()
        Public Property Footer As New ToolTipTitleItem()
        Public Property ShowFooterSeparator As Boolean
        Public Property AllowHtmlText As DefaultBoolean
    End Class

    Public Class DXMouseEventArgs
        Inherits MouseEventArgs
        Public Sub New(button As MouseButtons, clicks As Integer, x As Integer, y As Integer, delta As Integer)
            MyBase.New(button, clicks, x, y, delta)
        End Sub
        Public Property Handled As Boolean
        Public Shared Function GetMouseArgs(e As EventArgs) As DXMouseEventArgs
            Dim m = TryCast(e, MouseEventArgs)
            If TypeOf e Is DXMouseEventArgs Then Return DirectCast(e, DXMouseEventArgs)
            If m Is Nothing Then Return New DXMouseEventArgs(MouseButtons.None, 0, 0, 0, 0)
            Return New DXMouseEventArgs(m.Button, m.Clicks, m.X, m.Y, m.Delta)
        End Function
    End Class


    Public Enum ContextItemVisibility
        [Auto]
        Visible
        Hidden
    End Enum

    Public Enum ContextItemPosition
        [Default]
        Near
        Center
        Far
    End Enum

    Public Enum AnchorAlignment
        [Default]
        Far
        Near
        Left
        Right
        Top
        Bottom
    End Enum

    Public Class ContextItemAlignmentOptions
        Public Property Panel As ContextItemPanel
        Public Property Position As ContextItemPosition
    End Class

    Public Enum ContextItemPanel
        Center
        Top
        Bottom
        Left
        Right
    End Enum

    Public Class ContextItem
        Public Property Name As String
        Public Property Id As Guid = Guid.NewGuid()
        Public Property Caption As String
        Public Property Hint As String
        Public Property Tag As Object
        Public Property Visibility As ContextItemVisibility
        Public Property Padding As Padding
        Public Property AnchorAlignment As AnchorAlignment
        Public Property AnchorElementId As Guid
        Public ReadOnly Property AlignmentOptions As New ContextItemAlignmentOptions()
        Public ReadOnly Property ImageOptionsCollection As New ContextItemImageOptionsCollection()
        Public Property Enabled As Boolean = True
        Public Event Click As ContextItemClickEventHandler
        Friend Sub RaiseClick(dataItem As Object)
            RaiseEvent Click(Me, New ContextItemClickEventArgs(Me, dataItem))
        End Sub
    End Class

    Public Class ContextItemImageOptionsCollection
        Public ReadOnly Property ItemNormal As New ToolTipItemImageOptions()
        Public ReadOnly Property ItemHovered As New ToolTipItemImageOptions()
        Public ReadOnly Property ItemPressed As New ToolTipItemImageOptions()
    End Class

    Public Class SimpleContextButton
        Inherits ContextItem
    End Class

    Public Class ContextButton
        Inherits ContextItem
    End Class

    Public Class ContextItemCollection
        Inherits List(Of ContextItem)
        Default Public Overloads ReadOnly Property Item(name As String) As ContextItem
            Get
                Return Me.FirstOrDefault(Function(c) c.Name = name)
            End Get
        End Property
    End Class

    Public Class ContextItemClickEventArgs
        Inherits EventArgs
        Public Sub New(item As ContextItem, dataItem As Object)
            Me.Item = item : Me.DataItem = dataItem
        End Sub
        Public ReadOnly Property Item As ContextItem
        Public ReadOnly Property DataItem As Object
        Public Property ScreenBounds As Rectangle
    End Class

    Public Delegate Sub ContextItemClickEventHandler(sender As Object, e As ContextItemClickEventArgs)

    Public Class DeserializationSettings
        Public Shared Property [Default] As New DeserializationSettings()
        ' Runs a deserialisation the caller trusts.
        Public Shared Sub InvokeTrusted(action As Action)
            action?.Invoke()
        End Sub
        Public Shared Function InvokeTrusted(Of T)(func As Func(Of T)) As T
            Return func()
        End Function
        Public Shared Sub RegisterTrustedClass(t As Type)
        End Sub
        Public Shared Sub RegisterTrustedAssembly(a As Object)
        End Sub
    End Class

    Public Class OptionsLayoutBase
        Public Shared ReadOnly Property FullLayout As New OptionsLayoutBase()
        Public Property LayoutVersion As String
    End Class

    Public Class WorkspaceManager
        Inherits Component
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            container?.Add(Me)
        End Sub
        Public Property TargetControl As Control
        Public Property TransitionType As Object
        Public Property SaveTargetControlSettings As Boolean
        Public ReadOnly Property Workspaces As New List(Of Object)()
        ''' <summary>
        ''' Only the name is recorded; ApplyWorkspace and SaveWorkspace do nothing, so no layout is
        ''' captured, written or restored as it would be in DevExpress.
        ''' </summary>
        Public Sub CaptureWorkspace(name As String)
            Workspaces.Add(name)
        End Sub
        Public Sub ApplyWorkspace(name As String)
        End Sub
        Public Sub SaveWorkspace(name As String, path As String)
        End Sub
        ''' <summary>
        ''' Reports True whenever the file exists, but reads nothing and changes no layout.
        ''' </summary>
        Public Function LoadWorkspace(name As String, path As String) As Boolean
            Return IO.File.Exists(path)
        End Function
    End Class

    ' Shows HTML as plain text (tags taken out) in a scrolling panel.
    Public Class HtmlContentControl
        Inherits DevExpress.XtraEditors.Container.EditorContainer
        Private _html As String = ""
        Private ReadOnly _label As New Label() With {.AutoSize = True, .MaximumSize = New Size(600, 0)}
        Public Sub New()
            AutoScroll = True
            Controls.Add(_label)
            AddHandler HtmlTemplate.Changed, Sub() RefreshHtml()
        End Sub
        Public Property HtmlTemplate As New HtmlTemplate()
        Public Property DataContext As Object
        Public Property HtmlImages As Object
        Public Property UseDirectXPaint As DefaultBoolean
        Public Property AllowContentSelection As DefaultBoolean
        Public Property Html As String
            Get
                Return _html
            End Get
            Set(value As String)
                _html = If(value, "") : RefreshHtml()
            End Set
        End Property
        ''' <summary>
        ''' DataContext is never read, so ${...} bindings in a template show up as literal text
        ''' instead of data as in DevExpress, and Styles have no effect.
        ''' </summary>
        Public Sub RefreshHtml()
            Dim src = If(String.IsNullOrEmpty(_html), HtmlTemplate.Template, _html)
            _label.MaximumSize = New Size(Math.Max(100, ClientSize.Width - 8), 0)
            _label.Text = Net.WebUtility.HtmlDecode(System.Text.RegularExpressions.Regex.Replace(If(src, ""), "<[^>]+>", " "))
        End Sub
        ' The text wraps at the control's width.
        Protected Overrides Sub OnSizeChanged(e As EventArgs)
            MyBase.OnSizeChanged(e)
            RefreshHtml()
        End Sub
    End Class

    Public Class HtmlTemplate
        Private _template As String
        ' A new template is shown at once by the control that holds it.
        Friend Event Changed As EventHandler
        Public Property Template As String
            Get
                Return _template
            End Get
            Set(value As String)
                _template = value
                RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property
        Public Property Styles As String
        Public Sub [Set](template As String, styles As String)
            Me.Template = template : Me.Styles = styles
        End Sub
    End Class


    Public Enum SvgImageColorizationMode
        [Default]
        None
        CommonPalette
        Full
    End Enum

End Namespace
