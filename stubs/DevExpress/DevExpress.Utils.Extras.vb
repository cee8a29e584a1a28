' Stands in for DevExpress DevExpress.Utils sub-namespaces (Drawing, VisualEffects, Behaviors, Layout, Frames) and the workspace, HTML and context-button helpers.
Imports System.ComponentModel

Namespace DevExpress.Utils.Drawing

    Public Enum ImageLayoutMode
        [Default]
        Squeeze
        Stretch
        ZoomInside
        TopLeft
        MiddleCenter
    End Enum

    ''' Drawing helpers over a Graphics.
    Public Class GraphicsCache
        Implements IDisposable
        Public Sub New()
        End Sub
        Public Sub New(g As Graphics)
            Graphics = g
        End Sub
        Public Sub New(e As PaintEventArgs)
            Graphics = e.Graphics
        End Sub
        Public Property Graphics As Graphics
        Public Sub FillRectangle(color As Color, r As Rectangle)
            Using b As New SolidBrush(color)
                Graphics?.FillRectangle(b, r)
            End Using
        End Sub
        Public Sub FillRectangle(brush As Brush, r As Rectangle)
            Graphics?.FillRectangle(brush, r)
        End Sub
        Public Sub DrawRectangle(pen As Pen, r As Rectangle)
            Graphics?.DrawRectangle(pen, r)
        End Sub
        Public Sub DrawString(text As String, font As Font, brush As Brush, r As Rectangle)
            Graphics?.DrawString(text, font, brush, r)
        End Sub
        Public Function GetSolidBrush(color As Color) As Brush
            Return New SolidBrush(color)
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace DevExpress.Utils.VisualEffects

    Public Class BadgeProperties
        Friend Owner As Badge
        Private _text As String = ""
        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = value : Owner?.Refresh()
            End Set
        End Property
        Public Property TargetElement As Object
        Public Property Location As ContentAlignment = ContentAlignment.TopRight
        Public Property Offset As Point
        Public Property PaintStyle As Integer
        Public Property AllowImage As DefaultBoolean
        Public Property TextMargin As Padding
        Public ReadOnly Property Appearance As New AppearanceObject()
    End Class

    ''' A small label shown at the corner of its target control.
    Public Class Badge
        Inherits Component
        Private _visible As Boolean = True
        Private _label As Label
        Public Sub New()
            Properties.Owner = Me
        End Sub
        Public ReadOnly Property Properties As New BadgeProperties()
        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value : Refresh()
            End Set
        End Property
        Friend Sub Refresh()
            Dim target = TryCast(Properties.TargetElement, Control)
            If target Is Nothing OrElse target.Parent Is Nothing Then Return
            If _label Is Nothing Then
                _label = New Label() With {.AutoSize = True, .BackColor = Color.Firebrick, .ForeColor = Color.White}
                target.Parent.Controls.Add(_label)
            End If
            _label.Text = Properties.Text
            _label.Visible = _visible AndAlso Properties.Text <> ""
            _label.Location = New Point(target.Right - _label.Width + Properties.Offset.X, target.Top + Properties.Offset.Y)
            _label.BringToFront()
        End Sub
    End Class

    Public Class AdornerElementCollection
        Inherits List(Of Object)
    End Class

    Public Class AdornerUIManager
        Inherits Component
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            container?.Add(Me)
        End Sub
        Public ReadOnly Property Elements As New AdornerElementCollection()
        Public Property Owner As Control
        Public Sub BeginUpdate()
        End Sub
        Public Sub EndUpdate()
            For Each b In Elements.OfType(Of Badge)() : b.Refresh() : Next
        End Sub
        Public Sub Show()
            EndUpdate()
        End Sub
        Public Sub Hide()
        End Sub
    End Class

End Namespace

Namespace DevExpress.Utils.Behaviors

    Public Class BehaviorManager
        Inherits Component
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            container?.Add(Me)
        End Sub
        Public Sub Attach(Of T)(target As Object, Optional setup As Action(Of Object) = Nothing)
        End Sub
        Public Sub Detach(target As Object)
        End Sub
    End Class

End Namespace

Namespace DevExpress.Utils.Layout

    Public Class TablePanel
        Inherits TableLayoutPanel
    End Class

    Public Class StackPanel
        Inherits FlowLayoutPanel
    End Class

End Namespace

Namespace DevExpress.Utils.Frames

    Public Class LinkingEditor
        Public Property View As Object
    End Class

End Namespace

Namespace DevExpress.Utils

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
        Public Sub CaptureWorkspace(name As String)
            Workspaces.Add(name)
        End Sub
        Public Sub ApplyWorkspace(name As String)
        End Sub
        Public Sub SaveWorkspace(name As String, path As String)
        End Sub
        Public Function LoadWorkspace(name As String, path As String) As Boolean
            Return IO.File.Exists(path)
        End Function
    End Class

    ' Shows HTML as plain text (tags taken out) in a scrolling panel.
    Public Class HtmlContentControl
        Inherits Panel
        Private _html As String = ""
        Private ReadOnly _label As New Label() With {.AutoSize = True, .MaximumSize = New Size(600, 0)}
        Public Sub New()
            AutoScroll = True
            Controls.Add(_label)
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
        Public Sub RefreshHtml()
            Dim src = If(String.IsNullOrEmpty(_html), HtmlTemplate.Template, _html)
            _label.MaximumSize = New Size(Math.Max(100, ClientSize.Width - 8), 0)
            _label.Text = Net.WebUtility.HtmlDecode(System.Text.RegularExpressions.Regex.Replace(If(src, ""), "<[^>]+>", " "))
        End Sub
    End Class

    Public Class HtmlTemplate
        Public Property Template As String
        Public Property Styles As String
        Public Sub [Set](template As String, styles As String)
            Me.Template = template : Me.Styles = styles
        End Sub
    End Class

End Namespace
