' Stands in for DevExpress DevExpress.Utils.VisualEffects: badges shown as small labels at their target controls.
Imports System.ComponentModel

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
            ' Location, PaintStyle and Appearance are ignored in this stub, so the badge is always
            ' red and white at the top-right corner; for a target whose Right is 200, a label 30
            ' wide and an Offset of (5, -3), the label goes to x 175, y Top - 3.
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
        ''' <summary>
        ''' Hides nothing in this stub, while DevExpress hides the adorners; the badges stay
        ''' visible.
        ''' </summary>
        Public Sub Hide()
        End Sub
    End Class

End Namespace
