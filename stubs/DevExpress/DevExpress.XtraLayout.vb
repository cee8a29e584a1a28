' Stands in for DevExpress DevExpress.XtraLayout: a layout control that stacks captioned items one under another.
Imports DevExpress.Utils

Namespace DevExpress.XtraLayout

    Public Enum SizeConstraintsType
        [Default]
        SupportHorzAlignment
        Custom
    End Enum

    Public Class BaseLayoutItem
        Public Property Name As String
        Public Property Text As String = ""
        Public Property TextVisible As Boolean = True
        Public Property TextLocation As Locations
        Public Property TextToControlDistance As Integer = 5
        Public Property TextSize As Size
        Public Property Padding As DevExpress.XtraLayout.Utils.Padding
        Public Property Spacing As DevExpress.XtraLayout.Utils.Padding
        Public Property SizeConstraintsType As SizeConstraintsType
        Public Property MinSize As Size
        Public Property MaxSize As Size
        Public Property Size As Size
        Public Property Location As Point
        Public Property Visibility As Integer
        Public ReadOnly Property AppearanceItemCaption As New AppearanceObject()
        Public Property Owner As LayoutControl
    End Class

    Public Class LayoutControlItem
        Inherits BaseLayoutItem
        Public Property Control As Control
    End Class


    Public Class SimpleSeparator
        Inherits BaseLayoutItem
    End Class


    Public Class LayoutControlGroup
        Inherits BaseLayoutItem
        Public ReadOnly Property Items As New List(Of BaseLayoutItem)()
        Public Property EnableIndentsWithoutBorders As DefaultBoolean
        Public Property GroupBordersVisible As Boolean = True
        Public Property LayoutMode As Integer
        Public Function AddItem(caption As String, control As Control) As LayoutControlItem
            Dim i As New LayoutControlItem() With {.Text = caption, .Control = control, .Owner = Owner}
            Items.Add(i)
            Owner?.PerformLayout()
            Return i
        End Function
        Public Function AddItem(item As BaseLayoutItem) As BaseLayoutItem
            Items.Add(item) : item.Owner = Owner
            Owner?.PerformLayout()
            Return item
        End Function
        Public Function AddItem() As LayoutControlItem
            Return AddItem("", Nothing)
        End Function
        Public Function AddGroup(Optional text As String = "") As LayoutControlGroup
            Dim g As New LayoutControlGroup() With {.Text = text, .Owner = Owner}
            Items.Add(g)
            Return g
        End Function
    End Class

    ''' Places each item's caption and control in a row, rows one under another.
    Public Class LayoutControl
        Inherits Panel
        Implements System.ComponentModel.ISupportInitialize
        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
        Private _root As New LayoutControlGroup()
        Private ReadOnly _labels As New Dictionary(Of BaseLayoutItem, Label)
        Public Sub New()
            AutoScroll = True
            _root.Owner = Me
        End Sub
        Public Property Root As LayoutControlGroup
            Get
                Return _root
            End Get
            Set(value As LayoutControlGroup)
                _root = value
                If value IsNot Nothing Then value.Owner = Me
                PerformLayout()
            End Set
        End Property
        Public Property AllowCustomizationMenu As Boolean
        ''' <summary>
        ''' OptionsView here is a bare object with no settings, unlike DevExpress, where it holds
        ''' the layout's view options.
        ''' </summary>
        Public ReadOnly Property OptionsView As New Object()
        Public Sub BeginUpdate()
            SuspendLayout()
        End Sub
        Public Sub EndUpdate()
            ResumeLayout()
        End Sub
        Protected Overrides Sub OnLayout(levent As LayoutEventArgs)
            MyBase.OnLayout(levent)
            If _root Is Nothing Then Return
            Dim y = 4
            Place(_root, y)
        End Sub
        ''' <summary>
        ''' Puts every item that has a control into one column, with its caption label to the left,
        ''' and flattens nested groups with no caption or border; separators are skipped, and
        ''' Location, Size, Padding, Spacing, TextLocation, SizeConstraintsType and Visibility are
        ''' never read, unlike DevExpress, which places items by their layout positions, draws group
        ''' borders and separators, and hides items by visibility.
        ''' </summary>
        Private Sub Place(g As LayoutControlGroup, ByRef y As Integer)
            For Each it In g.Items
                Dim sub_ = TryCast(it, LayoutControlGroup)
                If sub_ IsNot Nothing Then Place(sub_, y) : Continue For
                Dim ci = TryCast(it, LayoutControlItem)
                If ci Is Nothing OrElse ci.Control Is Nothing Then Continue For
                Dim c = ci.Control
                If c.Parent IsNot Me Then Controls.Add(c)
                Dim x = 4
                If ci.TextVisible AndAlso ci.Text <> "" Then
                    Dim lbl As Label = Nothing
                    If Not _labels.TryGetValue(ci, lbl) Then
                        lbl = New Label() With {.AutoSize = False}
                        _labels(ci) = lbl
                        Controls.Add(lbl)
                    End If
                    lbl.Text = ci.Text
                    Dim w = If(ci.TextSize.Width > 0, ci.TextSize.Width, 100)
                    lbl.SetBounds(x, y + 3, w, Math.Max(ci.TextSize.Height, 15))
                    x += w + ci.TextToControlDistance
                End If
                Dim h = If(ci.MinSize.Height > 0, ci.MinSize.Height, c.Height)
                Dim width = ClientSize.Width - x - 8
                If ci.MaxSize.Width > 0 Then width = Math.Min(width, ci.MaxSize.Width)
                c.SetBounds(x, y, Math.Max(width, 20), h)
                y += h + 6
            Next
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraLayout.Utils

    Public Structure Padding
        Public Sub New(all As Integer)
            Left = all : Right = all : Top = all : Bottom = all
        End Sub
        Public Sub New(left As Integer, right As Integer, top As Integer, bottom As Integer)
            Me.Left = left : Me.Right = right : Me.Top = top : Me.Bottom = bottom
        End Sub
        Public Property Left As Integer
        Public Property Right As Integer
        Public Property Top As Integer
        Public Property Bottom As Integer
    End Structure

End Namespace
