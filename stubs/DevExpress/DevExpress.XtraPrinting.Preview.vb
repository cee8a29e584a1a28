' Stands in for DevExpress DevExpress.XtraPrinting.Preview: the document viewer shows the pages' rows; preview ribbon items keep their commands.
Imports System.ComponentModel

Namespace DevExpress.XtraPrinting.Preview

    Public Enum PrintPreviewRibbonPageGroupKind
        None
        Print
        PageSetup
        Navigation
        Zoom
        Background
        Export
        Document
        Close
    End Enum

    ''' <summary>Shows a report's or link's rows in a grid; DocumentSource is what it shows.</summary>
    Public Class DocumentViewer
        Inherits Control
        Private ReadOnly grid As New DataGridView() With {.Dock = DockStyle.Fill, .ReadOnly = True}
        Private _source As Object

        Public Sub New()
            Controls.Add(grid)
        End Sub

        Public Property PrintingSystem As PrintingSystemBase

        Public Property DocumentSource As Object
            Get
                Return _source
            End Get
            Set(value As Object)
                _source = value
                Dim r = TryCast(value, DevExpress.XtraReports.UI.XtraReport)
                If r IsNot Nothing Then
                    PrintingSystem = r.PrintingSystem
                    grid.DataSource = r.ExportTable()
                Else
                    Dim l = TryCast(value, LinkBase)
                    If l IsNot Nothing Then PrintingSystem = l.PrintingSystemBase
                    grid.DataSource = If(l IsNot Nothing, l.Table(), ExportWriter.TableOf(value))
                End If
            End Set
        End Property

    End Class

    Public Class DocumentViewerRibbonController
        Inherits Component
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            container?.Add(Me)
        End Sub
        Public Property DocumentViewer As DocumentViewer
        Public Property RibbonControl As DevExpress.XtraBars.Ribbon.RibbonControl
        Public Property RibbonStatusBar As DevExpress.XtraBars.Ribbon.RibbonStatusBar
    End Class

    Public Class PrintPreviewBarItem
        Inherits DevExpress.XtraBars.BarButtonItem
        Public Property Command As PrintingSystemCommand
        Public Property ContextSpecifier As Object
    End Class

    Public Class PrintPreviewStaticItem
        Inherits DevExpress.XtraBars.BarStaticItem
        Public Property Type As String = ""
    End Class

    Public Class ProgressBarEditItem
        Inherits DevExpress.XtraBars.BarEditItem
    End Class

    Public Class ZoomTrackBarEditItem
        Inherits DevExpress.XtraBars.BarEditItem
        Public Property Range As Integer() = {10, 500}
    End Class

    Public Class PrintPreviewRibbonPageGroup
        Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup
        Public Property Kind As PrintPreviewRibbonPageGroupKind
        Public Property ContextSpecifier As Object
    End Class

    Public Class PrintPreviewRibbonPage
        Inherits DevExpress.XtraBars.Ribbon.RibbonPage
        Public Property ContextSpecifier As Object
    End Class
End Namespace
