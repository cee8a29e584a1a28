' A custom control that paints a dial gauge on every Paint event: a gradient face, five coloured
' bands, 21 tick marks with six numeric labels from 0 to Max, a rim, a hub, a digital readout of
' CurrentAmount and an orange needle. Geometry goes through shared fields: the paint handler sets
' angle, distance, length and needle, then calls fcn_get_center, which writes center, and then
' fcn_get_length, which reads center and overwrites needle. Angles follow GDI+ and run clockwise
' from the positive x axis, so the scale sweeps 280 degrees from lower left (130) over the top to
' lower right (410). Option Compare Text makes the FormatType match case-insensitive.
Option Compare Text
Imports System.Drawing.Drawing2D
Namespace VDM
Public Class DialGauge
    Public Label As Label
    Public ItemId As String
    Public ItemCollection As New Collection
    Public BGColor As Color
    Public GaugeColor As Color
    ''' <summary>
    ''' Top of the scale. Labels sit at fifths of it, and while it is 0 the needle angle is not
    ''' recomputed.
    ''' </summary>
    Public Max As Integer
    Public CurrentAmount As Integer = 0
    ''' <summary>
    ''' Picks the format string, with any unmatched value falling back to "N".
    ''' </summary>
    Public FormatType As String
    Public Title2 As String
    Public Title1 As String
    Public TitleFontName As String
    Dim path As Object = New GraphicsPath()
    ''' <summary>
    ''' Current angle in degrees, read by both geometry helpers. It is an Integer, so fractional
    ''' steps are rounded when stored.
    ''' </summary>
    Dim angle As Integer = 130
    ''' <summary>
    ''' Reassigned by the paint handler before each use.
    ''' </summary>
    Public distance As Integer = Me.ClientRectangle.Width - 10
    Dim length As Integer = 0
    Dim center As Point
    Dim needle As Point
    Dim collect_numbers As Boolean = False
    Dim st_num As String = ""
    ''' <summary>
    ''' Needle angle, kept between paints.
    ''' </summary>
    Dim Total_count As Integer = 0
    Dim Format_str As String

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Layers are drawn in order and each covers the ones before: face, bands, bottom wedge, ticks
    ''' and labels, rim, hub, readout, and last the needle, which lies over the hub and the readout.
    ''' </summary>
    Private Sub DialGauge_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        Dim g As Graphics = e.Graphics
        Dim Dial_x As Integer = 0
        Dim Dial_y As Integer = 0
        Dim Dial_width As Integer = Me.ClientRectangle.Width
        Dim Dial_height As Integer = Me.ClientRectangle.Height
        Dim Dial_Brush As Brush = Brushes.White
        Dim Dial_Pen As Pen = New Pen(Color.Red, 15)
        Dim Dialrect As RectangleF = New RectangleF(Dial_x + 10, Dial_y + 10, Dial_width - 20, Dial_height - 20)
        ' Face and band path, inset 40. A 15-pixel pen centred on this outline covers insets 32.5
        ' to 47.5, so the rim drawn on Diarect3 (inset 33) sits at the bands' outer edge.
        Dim Dialrect2 As RectangleF = New RectangleF(Dial_x + 40, Dial_y + 40, Dial_width - 80, Dial_height - 80)
        Dim Diarect3 As RectangleF = New RectangleF(Dial_x + 33, Dial_y + 33, Dial_width - 66, Dial_height - 66)
        ' Font sizes follow width, so a 300-pixel control gives 10 and 300/35 = 8.57, which rounds
        ' to 9.
        Dim Myformat As Font = New Font("Microsoft Sans Serif", CType(Dial_width / 30, Integer), FontStyle.Bold)
        Dim Myformat2 As Font = New Font("Microsoft Sans Serif", CType(Dial_width / 35, Integer), FontStyle.Bold)
        Dim myBrush2 As LinearGradientBrush = New LinearGradientBrush(Dialrect, Color.Silver, Color.FromArgb(0, 64, 164), LinearGradientMode.BackwardDiagonal)
        Dim TXT_format As New StringFormat
        ' The rectangles and fonts above are already built from ClientRectangle, so this
        ' keeps the title widths, label offsets, hub and readout on the same client size.
        If Me.Dock = DockStyle.Fill Then
            Dial_width = Me.ClientRectangle.Width
            Dial_height = Me.ClientRectangle.Height
        End If
        TXT_format.Alignment = StringAlignment.Center
        TXT_format.LineAlignment = StringAlignment.Center

        GaugeTitle.Top = 7
        GaugeTitle.Width = Dial_width
        GaugeTitle.Text = Title1

        GaugeTitle2.Top = 7
        GaugeTitle2.Width = Dial_width
        GaugeTitle2.Text = Title2

        Select Case Me.FormatType
            Case "Decimal"
                Format_str = "N"
            Case "Percent"
                ' The escaped percent is a literal, so 45 shows as "45%" without the hundredfold
                ' scaling of "P".
                Format_str = "0\%"
            Case "Money"
                Format_str = "C"
            Case "FixPoint"
                Format_str = "F"
            Case "Exponential"
                Format_str = "E"
            Case "Number"
                Format_str = "N"
            Case "Hexadecimal"
                Format_str = "X"
            Case Else
                Format_str = "N"
        End Select
        ' When Max is 0 this is skipped, so Total_count keeps its last value, 0 on the first
        ' paint.
        If Me.Max <> 0 Then
            ' The 280 is the sweep in degrees. The amount is scaled over it, so Max 1000 with an
            ' amount of 500 points at 130 + 140 = 270.
            Total_count = 130 + Convert.ToInt32(CurrentAmount / Me.Max * 280)
            If CurrentAmount > Me.Max Then
                Total_count = 415
            End If
        End If
        g.FillEllipse(myBrush2, Dialrect2)
        g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        ' Bands start 56 degrees apart, matching the major ticks: red 130, purple 186, orange 242,
        ' yellow 298, green 354 to 411.
        g.DrawArc(Dial_Pen, Dialrect2, 130, 57.75)
        Dial_Pen.Dispose()
        Dial_Pen = New Pen(Brushes.Purple, 15)
        g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        g.DrawArc(Dial_Pen, Dialrect2, 186, 57.75)
        Dial_Pen.Dispose()
        Dial_Pen = New Pen(Brushes.Orange, 15)
        g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        g.DrawArc(Dial_Pen, Dialrect2, 242, 57.75)
        Dial_Pen.Dispose()
        Dial_Pen = New Pen(Brushes.Yellow, 15)
        g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        g.DrawArc(Dial_Pen, Dialrect2, 298, 60)
        Dial_Pen.Dispose()
        Dial_Pen = New Pen(Brushes.Green, 15)
        g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        g.DrawArc(Dial_Pen, Dialrect2, 354, 57)
        Dial_Pen.Dispose()
        Dial_Pen = New Pen(Brushes.Black, 15)
        g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        ' Fills the 80-degree gap below the scale (50 to 130 degrees) with the face gradient, over
        ' where the band ends run past the scale.
        g.FillPie(myBrush2, Dial_x + 33, Dial_y + 33, Dial_width - 66, Dial_height - 66, 410, 80)
        Dial_Pen.Dispose()
        Dial_Pen = New Pen(Brushes.Black, 15)
        g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        ' Reset because the previous paint left angle at the needle position.
        angle = 130
        Dim iCount As Integer = 0
        Do
            Dim flag As Boolean = False
            ' Reset each pass because label placement below makes distance negative.
            distance = Me.ClientRectangle.Width / 2 - 54
            ' Reset to the control centre because fcn_get_length overwrote needle on the last
            ' pass.
            needle = New Point(Me.ClientRectangle.Width / 2, Me.ClientRectangle.Height / 2)
            ' Major ticks are every fourth tick, start 8 pixels further in and are 30 long instead
            ' of 20.
            If angle = 130 Or angle = 186 Or angle = 242 Or angle = 298 Or angle = 354 Or angle = 410 Then
                length = 30
                distance -= 8
                Dial_Pen.Dispose()
                Dial_Pen = New Pen(Brushes.Black, 3)
                flag = True
                Select Case angle
                    Case 130
                        st_num = "0"
                    Case 186
                        ' Max/5 is floating division, so Max 1000 gives 200, formatted with
                        ' Format_str. The 130 label is always the plain string "0".
                        st_num = Convert.ToInt32(Me.Max / 5 * 1).ToString(Format_str)
                    Case 242
                        st_num = Convert.ToInt32(Me.Max / 5 * 2).ToString(Format_str)
                    Case 298
                        st_num = Convert.ToInt32(Me.Max / 5 * 3).ToString(Format_str)
                    Case 354
                        st_num = Convert.ToInt32(Me.Max / 5 * 4).ToString(Format_str)
                    Case 410
                        st_num = Convert.ToInt32(Me.Max / 5 * 5).ToString(Format_str)
                End Select
            Else
                length = 20
                Dial_Pen.Dispose()
                Dial_Pen = New Pen(Brushes.Black, 1)
            End If
            ' Order matters: center is the tick's inner end at distance along angle, then
            ' fcn_get_length puts needle length further out on the same ray.
            fcn_get_center()
            fcn_get_length()
            g.DrawLine(Dial_Pen, center, needle)
            If flag = True Then
                ' A negative distance measured from needle, now the tick's outer end, steps back
                ' toward the middle along the ray. The two top labels get a smaller step on
                ' controls wider than 400.
                Select Case angle
                    Case 242, 298

                        If Dial_width > 400 Then
                            distance = -(Dial_width / 9)
                            fcn_get_center()
                        Else
                            distance = -(Dial_width / 7)
                            fcn_get_center()
                        End If
                    Case 410
                        distance = -(Dial_width / 7)
                        fcn_get_center()
                    Case Else
                        distance = -(Dial_width / 6)
                        fcn_get_center()

                End Select

                Dim InnerStringFormat As StringFormat = New StringFormat
                InnerStringFormat.Alignment = StringAlignment.Center
                InnerStringFormat.LineAlignment = StringAlignment.Center
                g.DrawString(st_num, Myformat2, Dial_Brush, CType(center, PointF), InnerStringFormat)
                InnerStringFormat.Dispose()
                flag = False
            End If
            ' The Integer store rounds each step: 130 to 144, 158, 172, then 186, so ticks fall
            ' every 14 degrees and land exactly on the major angles.
            angle += 13.75
            If angle >= 418.75 Then
                angle = 130
            End If
            ' Twenty-one passes, covering 130 to 410 in 14-degree steps.
            iCount += 1
        Loop Until iCount > 20

        Dial_Pen.Dispose()
        Dial_Pen = New Pen(Brushes.Black, 2)
        g.DrawEllipse(Dial_Pen, Diarect3)
        Dim New_Faceplate As RectangleF = New RectangleF(Me.ClientRectangle.Width / 2 - (Dial_width - 30) / 2, Me.ClientRectangle.Height / 2 - (Dial_height - 30) / 2, Dial_width - 30, Dial_height - 30)

        Dial_Pen.Dispose()
        Dial_Pen = New Pen(Brushes.Black, 1)
        ' Hub, an eighth of the client size, centred.
        Dim rectangle As RectangleF = New RectangleF(Me.ClientRectangle.Width / 2 - (Dial_width / 8) / 2, Me.ClientRectangle.Height / 2 - (Dial_height / 8) / 2, Dial_width / 8, Dial_height / 8)
        myBrush2.Dispose()
        myBrush2 = New LinearGradientBrush(rectangle, Color.Silver, Color.Black, LinearGradientMode.BackwardDiagonal)
        g.FillEllipse(myBrush2, rectangle)
        g.DrawEllipse(Dial_Pen, rectangle)
        ' Readout box a third of the width and a tenth of the height, below centre. At 300 by 300
        ' it is at x 100, y about 217, 100 by 30.
        Dim digrectangle As RectangleF = New Rectangle(Me.ClientRectangle.Width / 2 - (Dial_width / 3) / 2, Me.ClientRectangle.Height / 2 - (Dial_height / 11) / 2 + Dial_height / 3 - 19, Dial_width / 3, Dial_height / 10)
        Dim digrectangle2 As Rectangle = New Rectangle(Me.ClientRectangle.Width / 2 - (Dial_width / 3) / 2, Me.ClientRectangle.Height / 2 - (Dial_height / 11) / 2 + Dial_height / 3 - 19, Dial_width / 3, Dial_height / 10)
        myBrush2.Dispose()
        myBrush2 = New LinearGradientBrush(digrectangle2, Color.Silver, Color.Black, LinearGradientMode.BackwardDiagonal)
        g.FillRectangle(myBrush2, digrectangle)
        g.DrawRectangle(Dial_Pen, digrectangle2)
        ' The readout always shows CurrentAmount itself, even when the needle is held at 415 for
        ' amounts over Max.
        g.DrawString(CurrentAmount.ToString(Format_str), Myformat, Brushes.White, digrectangle2, TXT_format)


        ' Needle: center lands at radius distance along Total_count, and the line runs from there
        ' back to the control centre.
        distance = Me.ClientRectangle.Width / 2 - 54
        needle = New Point(Me.ClientRectangle.Width / 2, Me.ClientRectangle.Height / 2)
        angle = Total_count
        fcn_get_center()
        Dial_Pen.Dispose()
        Dial_Pen = New Pen(Brushes.Orange, 3)
        g.DrawLine(Dial_Pen, center, needle)
        Dial_Pen.Dispose()
        myBrush2.Dispose()
        Myformat.Dispose()
        Myformat2.Dispose()
        TXT_format.Dispose()
        Dial_y = Dial_y + Dial_height
    End Sub

    ''' <summary>
    ''' Polar to point, using needle as the origin. Screen y grows downward, so rising angles turn
    ''' clockwise.
    ''' </summary>
    Private Sub fcn_get_center()
        Dim theta As Double = DegreesToRadians(angle)
        Dim x As Double = Math.Cos(theta) * distance
        Dim y As Double = Math.Sin(theta) * distance
        center = New Point(Convert.ToInt32(Math.Round(x) + needle.X), Convert.ToInt32(Math.Round(y) + needle.Y))

    End Sub
    ''' <summary>
    ''' Writes needle, so after this call needle is the far end of the segment and not the control
    ''' centre.
    ''' </summary>
    Private Sub fcn_get_length()
        Dim theta As Double = DegreesToRadians(angle)
        Dim x As Double = Math.Cos(theta) * length
        Dim y As Double = Math.Sin(theta) * length
        needle = New Point(Convert.ToInt32(Math.Round(x) + center.X), Convert.ToInt32(Math.Round(y) + center.Y))

    End Sub
    ''' <summary>
    ''' The parameter is an Integer, so any fractional degrees are dropped before conversion.
    ''' </summary>
    Private Function DegreesToRadians(ByVal angle As Integer) As Double
        Return angle * Math.PI / 180
    End Function
End Class
End Namespace
