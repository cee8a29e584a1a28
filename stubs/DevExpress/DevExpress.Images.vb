' Stands in for DevExpress.Images: the library's built-in image gallery. Its pictures can't be had, so each
' key gives a blank placeholder.
Namespace DevExpress.Images
    Public Class ImageResourceCache
        Public Shared ReadOnly Property [Default] As New ImageResourceCache()

        Public Function GetImage(key As String) As Image
            Return New Bitmap(If(key.Contains("32x32"), 32, 16), If(key.Contains("32x32"), 32, 16))
        End Function

        Public Function GetSvgImage(key As String) As DevExpress.Utils.Svg.SvgImage
            Return New DevExpress.Utils.Svg.SvgImage()
        End Function
    End Class
End Namespace
