' Stands in for DevExpress DevExpress.XtraReports.Security and .Diagnostics: the script permission setting and a report checker.
Namespace DevExpress.XtraReports.Security
    Public Enum ExecutionMode
        Unrestricted
        Deny
        Restricted
    End Enum

    Public Class ScriptPermissionManager
        Public Sub New(mode As ExecutionMode)
            Me.ExecutionMode = mode
        End Sub
        Public ReadOnly Property ExecutionMode As ExecutionMode
        Public Shared Property GlobalInstance As New ScriptPermissionManager(ExecutionMode.Unrestricted)
    End Class
End Namespace

Namespace DevExpress.XtraReports.Diagnostics
    Public Enum ErrorSource
        Control
        Band
        Report
    End Enum

    Public Enum ErrorType
        [Error]
        Warning
        Information
    End Enum

    Public Class ErrorInfo
        Public Property Code As String
        Public Property Message As String
        Public Property Data As Object
        Public Property ErrorSource As ErrorSource
        Public Property ErrorType As ErrorType
        Public Property ErrorCategory As String = "Layout"
    End Class

    ''' <summary>Finds plain layout faults: controls that reach past their band's right edge (the page less margins) and controls that overlap.</summary>
    Public Class ReportErrorDetector
        Private ReadOnly report As DevExpress.XtraReports.UI.XtraReport
        Public Sub New(report As DevExpress.XtraReports.UI.XtraReport)
            Me.report = report
        End Sub
        Public Function Detect() As List(Of ErrorInfo)
            Dim found As New List(Of ErrorInfo)
            Dim width = report.PageWidth - report.Margins.Left - report.Margins.Right
            For Each band In report.AllControls(Of DevExpress.XtraReports.UI.Band)()
                Dim cs = band.Controls.ToList()
                For i = 0 To cs.Count - 1
                    If cs(i).LeftF + cs(i).WidthF > width Then
                        found.Add(New ErrorInfo With {.Code = "OutOfPageBounds", .Message = $"The control '{cs(i).Name}' is outside the right page margin.", .Data = cs(i), .ErrorSource = ErrorSource.Control, .ErrorType = ErrorType.Warning})
                    End If
                    For j = i + 1 To cs.Count - 1
                        If cs(i).BoundsF.IntersectsWith(cs(j).BoundsF) Then
                            found.Add(New ErrorInfo With {.Code = "ControlsOverlap", .Message = $"The controls '{cs(i).Name}' and '{cs(j).Name}' overlap.", .Data = cs(i), .ErrorSource = ErrorSource.Control, .ErrorType = ErrorType.Warning})
                        End If
                    Next
                Next
            Next
            Return found
        End Function
    End Class
End Namespace
