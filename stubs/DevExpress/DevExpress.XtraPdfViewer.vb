' Stands in for DevExpress DevExpress.XtraPdfViewer: a viewer that opens a PDF file and hands back its page count and text.
Imports System.IO

Namespace DevExpress.XtraPdfViewer

    Public Class PdfPasswordRequestedEventArgs
        Inherits EventArgs
        Public Property FileName As String
        Public Property Password As Security.SecureString
        Public Property Cancel As Boolean
    End Class

    Public Class PdfSelectionContent
        Public Sub New(text As String)
            Me.Text = text
        End Sub
        Public ReadOnly Property Text As String
    End Class

    ''' <summary>Opens a PDF file; page count and text come from the file's page objects and text strings.</summary>
    Public Class PdfViewer
        Inherits Control

        Private pages As New List(Of String)
        Private selected As String = ""

        Public Event PasswordRequested As EventHandler(Of PdfPasswordRequestedEventArgs)

        Public ReadOnly Property PageCount As Integer
            Get
                Return pages.Count
            End Get
        End Property

        Private documentFilePath As String = ""

        Public Sub LoadDocument(path As String)
            DocumentFilePath = path
            Using f = File.OpenRead(path)
                LoadDocument(f)
            End Using
        End Sub

        Public Sub LoadDocument(stream As Stream)
            Using ms As New MemoryStream()
                stream.CopyTo(ms)
                Dim text = System.Text.Encoding.GetEncoding(28591).GetString(ms.ToArray())
                If text.Contains("/Encrypt") Then
                    Dim e As New PdfPasswordRequestedEventArgs() With {.FileName = DocumentFilePath}
                    RaiseEvent PasswordRequested(Me, e)
                End If
                pages = DevExpress.XtraPrinting.PdfWriter.ReadPages(text)
            End Using
            selected = ""
        End Sub


        Public Sub SelectAllText()
            selected = String.Join(vbLf, pages)
        End Sub

        Public Function GetSelectionContent() As PdfSelectionContent
            Return New PdfSelectionContent(selected)
        End Function

        ''' <summary>Draws a page's text lines into a bitmap whose longer side is the given size.</summary>
        Public Function CreateBitmap(pageNumber As Integer, largestEdgeLength As Integer) As Bitmap
            Dim b As New Bitmap(CInt(largestEdgeLength * 850 / 1100), largestEdgeLength)
            Using g = Graphics.FromImage(b), f As New Font(FontFamily.GenericMonospace, 10)
                g.Clear(Color.White)
                g.DrawString(pages(pageNumber - 1), f, Brushes.Black, 10, 10)
            End Using
            Return b
        End Function
    End Class
End Namespace
