' Stands in for DevExpress DevExpress.Drawing: image formats and paper kinds over System.Drawing's.
Imports System.Drawing.Imaging

Namespace DevExpress.Drawing

    ''' An image format, made from and turned back into System.Drawing's.
    Public Class DXImageFormat
        Public Sub New(format As ImageFormat)
            Me.Format = format
        End Sub
        Public ReadOnly Property Format As ImageFormat
        Public Shared ReadOnly Property Png As New DXImageFormat(ImageFormat.Png)
        Public Shared ReadOnly Property Jpeg As New DXImageFormat(ImageFormat.Jpeg)
        Public Shared ReadOnly Property Bmp As New DXImageFormat(ImageFormat.Bmp)
        Public Shared ReadOnly Property Gif As New DXImageFormat(ImageFormat.Gif)
        Public Shared ReadOnly Property Tiff As New DXImageFormat(ImageFormat.Tiff)
        Public Shared ReadOnly Property Emf As New DXImageFormat(ImageFormat.Emf)
        Public Shared Widening Operator CType(f As ImageFormat) As DXImageFormat
            Return If(f Is Nothing, Nothing, New DXImageFormat(f))
        End Operator
        Public Shared Widening Operator CType(f As DXImageFormat) As ImageFormat
            Return f?.Format
        End Operator
        Public Overrides Function ToString() As String
            Return Format.ToString()
        End Function
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim o = TryCast(obj, DXImageFormat)
            Return o IsNot Nothing AndAlso o.Format.Guid = Format.Guid
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return Format.Guid.GetHashCode()
        End Function
    End Class

End Namespace

Namespace DevExpress.Drawing.Printing

    ''' <summary>
    ''' This stub has only six paper kinds, unlike the DevExpress enum, which has many more,
    ''' numbered as in System.Drawing's PaperKind.
    ''' </summary>
    Public Enum DXPaperKind
        Custom = 0
        Letter = 1
        Legal = 5
        A3 = 8
        A4 = 9
        A5 = 11
    End Enum


End Namespace
