' Draws a round dial gauge on each paint: a gradient face, five coloured bands on a 280-degree
' scale from 130 to 410 degrees, 21 ticks with a value label on every fourth, a hub, a readout of
' CurrentAmount, and a needle whose angle comes from CurrentAmount over Max. Paint drives two
' helpers through shared fields: it sets angle, distance, SDistance and start, then SetEndPoint
' writes end and SetStartPoint overwrites start from end. The two must run in that order, and
' start must be reset before each new ray. Angles turn clockwise from the positive x axis because
' y grows downward, so 270 points straight up.
Option Compare Text

Imports System.Drawing.Drawing2D

Partial Public Class DialGauge
    Inherits System.Windows.Forms.UserControl

    Public Label As Label                 'Reference to the label to display it's value to
    Public ItemId As String
    Public ItemCollection As New Collection
    Public BGColor As Color
    Public GaugeColor As Color
    ''' <summary>
    ''' Full-scale value that maps to 410 degrees, and the major ticks are labelled with fifths of
    ''' it. For example, Max = 1000 gives 0, 200, 400, 600, 800 and 1000 before formatting. At 0 the
    ''' needle stays where the previous paint left it.
    ''' </summary>
    Public Max As Integer
    ''' <summary>
    ''' Shown in the readout and by the needle, but only read during Paint, so setting it changes
    ''' nothing on screen until the control is repainted.
    ''' </summary>
    Public CurrentAmount As Integer = 0
    ''' <summary>
    ''' Name matched in Paint to pick the numeric format used by both the scale labels and the
    ''' readout.
    ''' </summary>
    Public FormatType As String
    ''' <summary>
    ''' Title1 and Title2 are copied into the GaugeTitle and GaugeTitle2 labels on every paint.
    ''' </summary>
    Public Title2 As String
    Public Title1 As String
    Public TitleFontName As String

    Public Property Path = New Drawing2D.GraphicsPath    'The path object that defines how the gauge will look
    ''' <summary>
    ''' Shared input to SetEndPoint and SetStartPoint, in degrees; being an Integer, any fractional
    ''' step added to it is rounded on assignment.
    ''' </summary>
    Dim angle As Integer = 130              'Startposition of the needle
    ''' <summary>
    ''' Ray length for SetEndPoint; Paint sets it before each use and makes it negative to place
    ''' labels back toward the centre.
    ''' </summary>
    Public distance As Integer = (Me.ClientRectangle.Width) - 10              'Distance the arrow reaches from the center
    ''' <summary>
    ''' Tick length that SetStartPoint adds outward: 30 pixels for major ticks, 20 for minor ones.
    ''' </summary>
    Dim SDistance As Integer = 0
    Private [end] As Point                  'Endpoint of the needle, it's end most point
    Private start As Point             'Startpoint of the needle
    Private MouseOver As Boolean = False
    Private LabelText As String = ""
    ''' <summary>
    ''' Needle angle kept between paints; recomputed only when Max is nonzero.
    ''' </summary>
    Dim CurrentDegree As Integer = 0
    Dim LabelFormat As String

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Rebuilds the whole gauge from the fields on every paint in layer order: face and bands,
    ''' ticks and labels, inner ring, hub, readout box and text, and last the needle so it lies on
    ''' top. Every pen, brush, font and format created here is disposed before the handler ends.
    ''' </summary>
    Private Sub DialGauge_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        Dim g As Graphics = e.Graphics
        Dim x As Integer = 0
        Dim y As Integer = 0
        Dim w As Integer = Me.ClientRectangle.Width
        Dim h As Integer = Me.ClientRectangle.Height
        Dim brush As Brush = Brushes.White
        Dim pen As New Pen(Color.Red, 15)

        ' Container0 (10-pixel inset) sizes the background gradient, Container1 (40 inset) is the
        ' face and the line the bands are centred on, and Container2 (33 inset) is the inner ring
        ' outline.
        Dim Container0 As New RectangleF(x + 10, y + 10, w - 20, h - 20)            'Hier kun je het centrale vierkant aanpassen
        Dim Container1 As New RectangleF(x + 40, y + 40, w - 80, h - 80)
        Dim Container2 As New RectangleF(x + 33, y + 33, w - 66, h - 66)

        Dim BrushA As New LinearGradientBrush(Container0, Color.Silver, Color.FromArgb(0, 64, 164), LinearGradientMode.ForwardDiagonal)   'Makes a gradient brush for drawing the background of the gauge
        ' Font sizes scale with width: at w = 300 the readout uses 10 points and the labels 9,
        ' since 300 / 35 = 8.57 rounds up.
        Dim amountFont As New Font("Arial", Convert.ToInt32(w / 30), System.Drawing.FontStyle.Bold)
        Dim Valuefont As New Font("Arial", Convert.ToInt32(w / 35), System.Drawing.FontStyle.Bold)
        Dim stringFormat As New StringFormat

        ' The titles, label offsets, hub and readout use the same client size as the containers,
        ' gradient and fonts above.
        If Me.Dock = System.Windows.Forms.DockStyle.Fill Then
            w = Me.ClientRectangle.Width
            h = Me.ClientRectangle.Height
        End If
        stringFormat.Alignment = StringAlignment.Center
        stringFormat.LineAlignment = StringAlignment.Center

        GaugeTitle.Top = 7
        GaugeTitle.Width = w
        GaugeTitle.Text = Title1

        GaugeTitle2.Top = 7
        GaugeTitle2.Width = w
        GaugeTitle2.Text = Title2


        Dim LabelStep As Integer = 0
        Dim LabelDeg As Integer = 0


        ' Option Compare Text makes these matches case-insensitive. Nothing or any other name
        ' falls back to N0. Percentage appends a literal percent sign, so an amount of 50 reads
        ' as 50%.
        Select Case FormatType
            Case "Currency"
                LabelFormat = "C0"
            Case "Decimal"
                LabelFormat = "D0"
            Case "Scientific/Exponential"
                LabelFormat = "E"
            Case "Fixed-point"
                LabelFormat = "F"
            Case "General"
                LabelFormat = "G"
            Case "Number"
                LabelFormat = "N0"
            Case "Percentage"
                LabelFormat = "0\%"
            Case Else
                LabelFormat = "N0"
        End Select


        ' With Max = 0 nothing is recomputed, so CurrentDegree keeps its value from the previous
        ' paint (0 on the first).
        If Max = 0 Then
        Else
            ' The amount is scaled over the scale's 280 degrees (130 to 410), so Max = 100 with an
            ' amount of 100 gives 410, and Max = 2800 with 1400 gives 270, straight up.
            CurrentDegree = 130 + Convert.ToInt32(CurrentAmount / Max * 280)

            ' An amount above Max would swing past the end of the scale, so it is pinned five
            ' degrees beyond 410. For example, Max = 100 with 150 would give 550 but is drawn at
            ' 415.
            If CurrentAmount > Max Then
                CurrentDegree = 415
            End If

        End If

        ' Each 15-pixel band is an arc on Container1's edge. The start angles 130, 186, 242, 298
        ' and 354 match the major ticks, so each band spans one fifth of the scale.
        g.FillEllipse(BrushA, Container1)
        g.SmoothingMode = SmoothingMode.HighQuality
        g.DrawArc(pen, Container1, 130, 57.75)
        pen.Dispose()
        pen = New Pen(Brushes.Purple, 15)
        g.SmoothingMode = SmoothingMode.HighQuality
        g.DrawArc(pen, Container1, 186, 57.75)
        pen.Dispose()
        pen = New Pen(Brushes.Orange, 15)
        g.SmoothingMode = SmoothingMode.HighQuality
        g.DrawArc(pen, Container1, 242, 57.75)
        pen.Dispose()
        pen = New Pen(Brushes.Yellow, 15)
        g.SmoothingMode = SmoothingMode.HighQuality
        g.DrawArc(pen, Container1, 298, 60)
        pen.Dispose()
        pen = New Pen(Brushes.Green, 15)
        g.SmoothingMode = SmoothingMode.HighQuality
        g.DrawArc(pen, Container1, 354, 57)
        pen.Dispose()
        pen = New Pen(Brushes.Black, 15)
        g.SmoothingMode = SmoothingMode.HighQuality
        ' Paints the face gradient over the wedge from 410 to 490 degrees (130 again), filling the
        ' gap below the scale and covering the band end that runs a degree into it.
        g.FillPie(BrushA, x + 33, y + 33, w - 66, h - 66, 410, 80)
        pen.Dispose()
        pen = New Pen(Brushes.Black, 15)
        g.SmoothingMode = SmoothingMode.HighQuality

        'Dit is de loop voor de streepjes aan de buitenkant van de cirkel
        angle = 130
        ' Twenty-one ticks cover 130 to 410. Because angle is an Integer, 130 + 13.75 is stored as
        ' 144 and every later step adds exactly 14, so every fourth tick lands on 186, 242, 298,
        ' 354 and 410 and the major-tick test matches.
        For i = 0 To 20
            Dim showLabel As Boolean = False
            distance = (Me.ClientRectangle.Width) / 2 - 54
            ' start is rebuilt at the centre each tick because SetStartPoint overwrote it on the
            ' previous pass.
            start = New Point((Me.ClientRectangle.Width) / 2, (Me.ClientRectangle.Height) / 2)

            ' Major ticks start 8 pixels nearer the centre and run 30 outward with a 3-pixel pen,
            ' so they reach 22 pixels past the minor ticks' inner end; minor ticks run 20 with a
            ' 1-pixel pen.
            If angle = 130 Or angle = 186 Or angle = 242 Or angle = 298 Or angle = 354 Or angle = 410 Then
                SDistance = 30
                distance -= 8
                pen.Dispose()
                pen = New Pen(Brushes.Black, 3)
                showLabel = True

                Select Case angle
                    Case 130
                        LabelText = "0"
                    Case 186
                        ' Each major tick shows a fifth of Max rounded to an integer, then
                        ' formatted. For example, Max = 1000 shows 200 here.
                        LabelText = Convert.ToInt32(Max / 5 * 1).ToString(LabelFormat)
                    Case 242
                        LabelText = Convert.ToInt32(Max / 5 * 2).ToString(LabelFormat)
                    Case 298
                        LabelText = Convert.ToInt32(Max / 5 * 3).ToString(LabelFormat)
                    Case 354
                        LabelText = Convert.ToInt32(Max / 5 * 4).ToString(LabelFormat)
                    Case 410
                        LabelText = Convert.ToInt32(Max / 5 * 5).ToString(LabelFormat)
                End Select

            Else
                SDistance = 20
                pen.Dispose()
                pen = New Pen(Brushes.Black, 1)
            End If

            ' SetEndPoint puts end at distance from the centre, then SetStartPoint moves start
            ' SDistance further out on the same ray, and the tick is drawn between them.
            Call Me.SetEndPoint()
            Call Me.SetStartPoint()
            g.DrawLine(pen, [end], start)

            If showLabel = True Then

                ' A negative distance applied from start, now the tick's outer end, pulls the
                ' label toward the centre. At w = 300 the 130 label sits 50 pixels inside, and the
                ' 242 and 298 labels sit 43 inside (300 / 7 rounded); wider than 400, those two
                ' use w / 9.
                Select Case angle
                    Case 242
                        If w > 400 Then
                            distance = -(w / 9)
                            Call Me.SetEndPoint()
                        Else
                            distance = -(w / 7)
                            Call Me.SetEndPoint()
                        End If
                    Case 298
                        If w > 400 Then
                            distance = -(w / 9)
                            Call Me.SetEndPoint()
                        Else
                            distance = -(w / 7)
                            Call Me.SetEndPoint()
                        End If
                    Case 410
                        distance = -(w / 7)
                        Call Me.SetEndPoint()
                    Case Else
                        distance = -(w / 6)
                        Call Me.SetEndPoint()
                End Select

                Dim LabelstringFormat As New StringFormat()
                LabelstringFormat.Alignment = StringAlignment.Center
                LabelstringFormat.LineAlignment = StringAlignment.Center
                ' end is the label's centre point, since both alignments are centred.
                g.DrawString(LabelText, Valuefont, brush, [end], LabelstringFormat)
                LabelstringFormat.Dispose()
                showLabel = False
            End If

            angle += 13.75
            ' Only reached after the last tick, where 410 + 13.75 rounds to 424.
            If angle >= 418.75 Then
                angle = 130
            End If

        Next

        pen.Dispose()
        pen = New Pen(Brushes.Black, 2)
        g.DrawEllipse(pen, Container2)


        Dim rect As RectangleF
        rect = New RectangleF(Me.ClientRectangle.Width / 2 - (w - 30) / 2, Me.ClientRectangle.Height / 2 - (h - 30) / 2, w - 30, h - 30)

        Dim CenterRectangle0 As RectangleF                          'Rectangle that holds the arrow-center and shading
        pen.Dispose()
        pen = New Pen(Brushes.Black, 1)
        ' The hub is a circle one eighth of the client size centred on the pivot; at 300 by 300 it
        ' is 37.5 pixels across.
        CenterRectangle0 = New RectangleF(Me.ClientRectangle.Width / 2 - (w / 8) / 2, Me.ClientRectangle.Height / 2 - (h / 8) / 2, w / 8, h / 8)
        BrushA.Dispose()
        BrushA = New LinearGradientBrush(CenterRectangle0, Color.Silver, Color.Black, LinearGradientMode.ForwardDiagonal)
        g.FillEllipse(BrushA, CenterRectangle0)
        g.DrawEllipse(pen, CenterRectangle0)

        Dim CenterRectangle As Rectangle                               'Rectangle that holds the display 
        ' The readout box is a third of the width wide and a tenth of the height tall, centred
        ' horizontally below the pivot. At 300 by 300 it is 100 by 30 at (100, 217), since 150 -
        ' 13.6 + 100 - 19 rounds to 217.
        CenterRectangle0 = New Rectangle(Me.ClientRectangle.Width / 2 - (w / 3) / 2, Me.ClientRectangle.Height / 2 - (h / 11) / 2 + (h / 3) - 19, w / 3, h / 10)
        CenterRectangle = New Rectangle(Me.ClientRectangle.Width / 2 - (w / 3) / 2, Me.ClientRectangle.Height / 2 - (h / 11) / 2 + (h / 3) - 19, w / 3, h / 10)
        BrushA.Dispose()
        BrushA = New LinearGradientBrush(CenterRectangle, Color.Silver, Color.Black, LinearGradientMode.ForwardDiagonal)
        g.FillRectangle(BrushA, CenterRectangle0)
        g.DrawRectangle(pen, CenterRectangle)


        g.DrawString(CurrentAmount.ToString(LabelFormat), amountFont, Brushes.White, CenterRectangle, stringFormat)

        ' Reset because the tick loop left distance negative and start at a tick's outer end; at w
        ' = 300 the needle is 96 pixels long.
        distance = (Me.ClientRectangle.Width) / 2 - 54
        start = New Point((Me.ClientRectangle.Width) / 2, (Me.ClientRectangle.Height) / 2)
        angle = CurrentDegree
        Call Me.SetEndPoint()
        pen.Dispose()
        pen = New Pen(Brushes.Orange, 3)
        g.DrawLine(pen, [end], start)
        pen.Dispose()
        BrushA.Dispose()
        amountFont.Dispose()
        Valuefont.Dispose()
        stringFormat.Dispose()

        y += h

    End Sub

    ''' <summary>
    ''' Offsets start by distance along angle. For example, angle 270 and distance 96 from (150,
    ''' 150) gives (150, 54).
    ''' </summary>
    Private Sub SetEndPoint()
        Dim Rads As Double = Me.DegreesToRadians(angle)             'De 'angle' is de hoek waarmee de wijzer ronddraait
        Dim ref_x As Double = Math.Cos(Rads) * distance
        Dim ref_y As Double = Math.Sin(Rads) * distance
        Me.[end] = New Point(Convert.ToInt32(Math.Round(ref_x) + Me.start.X), Convert.ToInt32(Math.Round(ref_y) + Me.start.Y))
    End Sub

    ''' <summary>
    ''' Same calculation with SDistance but measured from end, and it replaces start, so any later
    ''' ray must reset start first.
    ''' </summary>
    Private Sub SetStartPoint()
        Dim Rads As Double = Me.DegreesToRadians(angle)             'De 'angle' is de hoek waarmee de wijzer ronddraait
        Dim ref_x As Double = Math.Cos(Rads) * SDistance
        Dim ref_y As Double = Math.Sin(Rads) * SDistance
        Me.start = New Point(Convert.ToInt32(Math.Round(ref_x) + Me.[end].X), Convert.ToInt32(Math.Round(ref_y) + Me.[end].Y))
    End Sub

    ''' <summary>
    ''' For example, 90 gives pi / 2.
    ''' </summary>
    Private Function DegreesToRadians(angle As Integer) As Double

        Dim rads As Double = angle * Math.PI / 180


        Return rads
    End Function

End Class
