' Stands in for DevExpress DevExpress.Utils.Svg: SVG images kept as their text; pictures come out as blank placeholders.
Imports System.IO

Namespace DevExpress.Utils.Svg

    Public Class SvgImage
        Public Sub New()
        End Sub
        Public Sub New(stream As Stream)
            Using r As New StreamReader(stream)
                Source = r.ReadToEnd()
            End Using
        End Sub
        Public Property Source As String = ""
        Public Property Width As Double = 16
        Public Property Height As Double = 16
        Public Shared Function FromFile(path As String) As SvgImage
            Return New SvgImage() With {.Source = File.ReadAllText(path)}
        End Function
        Public Shared Function FromStream(stream As Stream) As SvgImage
            Return New SvgImage(stream)
        End Function
        ''' <summary>
        ''' Ignores the name and the assembly and returns an empty image, whereas DevExpress loads
        ''' the named SVG resource.
        ''' </summary>
        Public Shared Function FromResources(name As String, asm As Reflection.Assembly) As SvgImage
            Return New SvgImage()
        End Function
        Public Sub Save(stream As Stream)
            Dim b = Text.Encoding.UTF8.GetBytes(Source)
            stream.Write(b, 0, b.Length)
        End Sub
        Public Function Render(palette As Object, Optional scale As Double = 1.0) As Image
            Return New Bitmap(Math.Max(1, CInt(Width * scale)), Math.Max(1, CInt(Height * scale)))
        End Function
        Public Shared Widening Operator CType(img As Image) As SvgImage
            Return If(img Is Nothing, Nothing, New SvgImage() With {.Width = img.Width, .Height = img.Height})
        End Operator
    End Class

End Namespace
