' Stands in for DevExpress DevExpress.XtraEditors.TableLayout: item templates whose elements a list's CustomizeItem handler fills.

Namespace DevExpress.XtraEditors.TableLayout

    Public Class TableDefinitionBase
        Public Property Length As New TableDefinitionLength()
    End Class

    Public Class TableDefinitionLength
        Public Property Value As Double
        Public Property Type As Integer
    End Class

    Public Class TableRowDefinition
        Inherits TableDefinitionBase
    End Class

    Public Class TableColumnDefinition
        Inherits TableDefinitionBase
    End Class

    Public Class TemplatedItemElement
        Public Property FieldName As String
        Public Property Text As String
        Public Property TextAlignment As Integer
        Public Property TextLocation As Point
        Public Property ColumnIndex As Integer
        Public Property RowIndex As Integer
        Public Property ImageAlignment As Integer
        Public Property ImageToTextAlignment As Integer
        Public Property ImageScaleMode As Integer
        Public Property Appearance As New DevExpress.Utils.AppearanceObject()
        Public ReadOnly Property ImageOptions As New DevExpress.Utils.ToolTipItemImageOptions()
        Public Property Visible As Boolean = True
        Public Property Width As Integer
        Public Property Height As Integer
    End Class

    Public Class ItemTemplateBase
        Public Property Name As String
        Public ReadOnly Property Elements As New List(Of TemplatedItemElement)()
        Public ReadOnly Property Columns As New List(Of TableColumnDefinition)()
        Public ReadOnly Property Rows As New List(Of TableRowDefinition)()
    End Class

    ''' One item drawn from a template; its elements are copies the handler may change.
    Public Class TemplatedItem
        ''' <summary>
        ''' Elements copy only FieldName, Text, ColumnIndex and RowIndex from the template, and
        ''' blank ones are added until there are two, unlike DevExpress, whose item has exactly its
        ''' template's elements with all their settings.
        ''' </summary>
        Public Sub New(template As ItemTemplateBase)
            If template IsNot Nothing Then
                For Each e In template.Elements
                    Elements.Add(New TemplatedItemElement() With {.FieldName = e.FieldName, .Text = e.Text, .ColumnIndex = e.ColumnIndex, .RowIndex = e.RowIndex})
                Next
            End If
            While Elements.Count < 2 : Elements.Add(New TemplatedItemElement()) : End While
        End Sub
        Public ReadOnly Property Elements As New List(Of TemplatedItemElement)()
    End Class

End Namespace
