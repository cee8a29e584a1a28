' Stands in for DevExpress DevExpress.Utils.Drawing: drawing helpers over a Graphics, and image layout modes.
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
        ''' <summary>
        ''' Hands out a new brush on each call, unlike DevExpress, whose cache keeps one brush per
        ''' colour, owns it and disposes it.
        ''' </summary>
        Public Function GetSolidBrush(color As Color) As Brush
            Return New SolidBrush(color)
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' What an object painter draws on and where.
    Public Class ObjectInfoArgs
        Public Property Bounds As Rectangle
        Public Property Cache As GraphicsCache
    End Class

    Public Class ObjectPainter
        Public Overridable Sub DrawObject(info As ObjectInfoArgs)
        End Sub
        Public Shared Sub DrawObject(cache As GraphicsCache, painter As ObjectPainter, info As ObjectInfoArgs)
            info.Cache = cache
            painter.DrawObject(info)
        End Sub
    End Class

End Namespace
