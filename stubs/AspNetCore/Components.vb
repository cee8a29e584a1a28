' Stands in for Blazor's Microsoft.AspNetCore.Components: markup text and a render tree builder that writes the elements as HTML.
Imports System.Net
Imports System.Text

Namespace Microsoft.AspNetCore.Components

    ''' <summary>Text that is shown as markup, not escaped.</summary>
    Public Structure MarkupString
        Public Sub New(value As String)
            Me.Value = value
        End Sub
        Public ReadOnly Property Value As String
        Public Shared Narrowing Operator CType(value As String) As MarkupString
            Return New MarkupString(value)
        End Operator
        Public Shared Widening Operator CType(markup As MarkupString) As String
            Return markup.Value
        End Operator
        Public Overrides Function ToString() As String
            Return Value
        End Function
    End Structure

    Public Delegate Sub RenderFragment(builder As Rendering.RenderTreeBuilder)
End Namespace

Namespace Microsoft.AspNetCore.Components.Rendering

    ''' <summary>Writes the elements, attributes and text it is given as HTML; ToString returns it.</summary>
    Public NotInheritable Class RenderTreeBuilder
        Private ReadOnly html As New StringBuilder()
        Private ReadOnly open As New Stack(Of String)
        Private startTagOpen As Boolean

        ''' <summary>
        ''' The sequence number is ignored; Blazor uses it to diff render trees, while here the
        ''' output is plain appended HTML.
        ''' </summary>
        Public Sub OpenElement(sequence As Integer, elementName As String)
            EndStartTag()
            html.Append("<"c).Append(elementName)
            open.Push(elementName)
            startTagOpen = True
        End Sub

        ''' <summary>
        ''' Nothing checks that the attribute follows OpenElement, as Blazor does.
        ''' </summary>
        Public Sub AddAttribute(sequence As Integer, name As String, value As Object)
            html.Append(" "c).Append(name).Append("=""").Append(WebUtility.HtmlEncode(Convert.ToString(value))).Append(""""c)
        End Sub

        Public Sub AddContent(sequence As Integer, textContent As String)
            EndStartTag()
            html.Append(WebUtility.HtmlEncode(textContent))
        End Sub

        Public Sub CloseElement()
            EndStartTag()
            html.Append("</").Append(open.Pop()).Append(">"c)
        End Sub

        Private Sub EndStartTag()
            If startTagOpen Then html.Append(">"c)
            startTagOpen = False
        End Sub

        Public Overrides Function ToString() As String
            Return html.ToString()
        End Function
    End Class
End Namespace
