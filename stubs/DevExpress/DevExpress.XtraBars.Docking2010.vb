' Stands in for DevExpress DevExpress.XtraBars.Docking2010: header buttons, the document manager and document event arguments.
Imports DevExpress.Utils

Namespace DevExpress.XtraBars.Docking2010

    ''' <summary>
    ''' Imitates header buttons, the document manager and the tabbed view mostly as plain property
    ''' holders. Only TabbedView.ActivateDocument acts: it looks up a document by its control and
    ''' raises DocumentActivated.
    ''' </summary>
    Public Enum ButtonStyle
        PushButton
        CheckButton
    End Enum

    Public Interface IButton
        Property Caption As String
        Property Tag As Object
    End Interface

    Public Class ButtonImageOptions
        Public Property Image As Image
        Public Property SvgImage As DevExpress.Utils.Svg.SvgImage
        Public Property SvgImageSize As Size
        Public Property SvgImageColorizationMode As SvgImageColorizationMode
        Public Property ImageUri As Object
    End Class

    Public Class WindowsUIButton
        Implements IButton
        Public Sub New()
        End Sub
        Public Sub New(caption As String, style As ButtonStyle)
            Me.Caption = caption : Me.Style = style
        End Sub
        Public Property Caption As String Implements IButton.Caption
        Public Property Tag As Object Implements IButton.Tag
        Public Property Style As ButtonStyle
        Public Property UseCaption As Boolean = True
        Public Property ToolTip As String
        Public Property EnableImageTransparency As Boolean
        Public Property Checked As Boolean
        Public Property Visible As Boolean = True
        Public Property Enabled As Boolean = True
        Public ReadOnly Property ImageOptions As New ButtonImageOptions()
    End Class


    Public Class ButtonCollection
        Inherits List(Of IButton)
        Public Overloads Sub AddRange(items As IButton())
            MyBase.AddRange(items)
        End Sub
    End Class

    Public Class ButtonEventArgs
        Inherits EventArgs
        Public Sub New(button As IButton)
            Me.Button = button
        End Sub
        Public ReadOnly Property Button As IButton
        Public Property Handled As Boolean
    End Class

    Public Delegate Sub ButtonEventHandler(sender As Object, e As ButtonEventArgs)

    Public Class DocumentManager
        Inherits System.ComponentModel.Component
        Public Sub New()
        End Sub
        Public Sub New(container As System.ComponentModel.IContainer)
            container?.Add(Me)
        End Sub
        ''' <summary>
        ''' Setting MdiParent does nothing in this stub, whereas DevExpress then shows the form's
        ''' MDI children as documents.
        ''' </summary>
        Public Property MdiParent As Form
        Public Property ContainerControl As Control
        Public Property View As Object
        Public Property MenuManager As DevExpress.Utils.Menu.IDXMenuManager
    End Class

End Namespace

Namespace DevExpress.XtraBars.Docking2010.Views

    Public Class BaseDocument
        Public Property Caption As String
        Public Property Control As Control
        Public Property Form As Form
        Public Property Tag As Object
    End Class

    Public Class DocumentEventArgs
        Inherits EventArgs
        Public Sub New(document As BaseDocument)
            Me.Document = document
        End Sub
        Public ReadOnly Property Document As BaseDocument
    End Class


End Namespace

Namespace DevExpress.XtraBars.Docking2010.Views.Tabbed

    ''' <summary>The tabbed view of an MDI document manager: what its documents allow.</summary>
    Public Class TabbedView
        Public ReadOnly Property DocumentProperties As New DocumentProperties()
        Public ReadOnly Property Documents As New List(Of BaseDocument)()
        Public Property ActiveDocument As BaseDocument
        Public Event DocumentActivated As EventHandler(Of DocumentEventArgs)
        ''' Makes the document that shows the control the active one.
        Public Sub ActivateDocument(control As Control)
            Dim d = Documents.FirstOrDefault(Function(x) x.Control Is control)
            If d Is Nothing Then Return
            ActiveDocument = d
            control.BringToFront()
            RaiseEvent DocumentActivated(Me, New DocumentEventArgs(d))
        End Sub
    End Class

    Public Class DocumentProperties
        Public Property AllowClose As Boolean = True
        Public Property AllowFloat As Boolean = True
    End Class

End Namespace
