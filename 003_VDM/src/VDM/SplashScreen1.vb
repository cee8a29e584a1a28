' Splash form shown while the application loads, styled with its own skin instead of the
' application default. On load it applies the default orange progress colours, logo and icon. If a
' branding file exists in the application data folder, it then reads the logo entries and swaps in
' blue styling for matching values. Errors while reading are logged and keep whatever styling was
' already applied.
Option Compare Text
Imports System.IO

Namespace VDM
Public Class SplashScreen1
    Inherits DevExpress.XtraSplashScreen.SplashScreen
    Public Sub New()
        InitializeComponent()
    End Sub

    Public Overrides Sub ProcessCommand(ByVal cmd As [Enum], ByVal arg As Object)
        MyBase.ProcessCommand(cmd, arg)
    End Sub
    Public Enum SplashScreenCommand
        SomeCommandId
    End Enum

    Private turnCollection As DevExpress.LookAndFeel.UserLookAndFeel
    ''' <summary>
    ''' Created on first access and reused afterwards, so the splash keeps the named skin
    ''' independent of the default look and feel.
    ''' </summary>
    Protected Overrides ReadOnly Property TargetLookAndFeel As DevExpress.LookAndFeel.UserLookAndFeel
        Get
            If Me.turnCollection Is Nothing Then
                Me.turnCollection = New DevExpress.LookAndFeel.UserLookAndFeel(Me) With {.UseDefaultLookAndFeel = False, .SkinName = "Lilian"}
            End If
            Return Me.turnCollection
        End Get
    End Property

    Private Sub SplashScreen1_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Me.marqueeProgressBarControl1.Properties.StartColor = Color.FromArgb(237, 133, 29)
        Me.marqueeProgressBarControl1.Properties.EndColor = Color.FromArgb(237, 133, 29)
        Me.pictureEdit2.Image = My.Resources.norvavel_logo_large
        Me.Icon = My.Resources.VDMv7

        If File.Exists(VDMSettings.AppData & "Participants.Branding") Then
            Dim i As Integer
            Try
                Dim Lines() As String = File.ReadAllLines(VDMSettings.AppData & "Participants.Branding")
                ' Starts at Lines(1), skipping the first line. For three lines, i runs 0 and 1,
                ' reading Lines(1) and Lines(2).
                Do While i < Lines.Count - 1
                    ' Tab-separated: column 1 holds the setting name and column 2 the encoded
                    ' value. A line with too few columns throws, ending the loop through the
                    ' Catch.
                    Dim Values() As String = Split(Lines(i + 1), vbTab, -1, CompareMethod.Text)
                    Select Case Values(1)
                        Case "Logo"
                            Dim _Logo As String = VDMMain.DecodeItem(Values(2), "Logo")
                            ' Every Logo line is applied in file order, so the last one decides
                            ' the image.
                            Select Case _Logo
                                Case "FastPath"
                                    Me.pictureEdit2.Image = My.Resources.Zaldatro_Wait_Form
                                    Me.pictureEdit2.Properties.SizeMode = DevExpress.XtraEditors.Controls.PictureSizeMode.Clip
                                    Me.marqueeProgressBarControl1.Properties.StartColor = Color.FromArgb(2, 105, 180)
                                    Me.marqueeProgressBarControl1.Properties.EndColor = Color.FromArgb(2, 105, 180)
                                    Me.Icon = My.Resources.zaldatro_blue_white_Y37_icon
                                Case "FastPathAlt"
                                    Me.pictureEdit2.Image = My.Resources.Zaldatro_Wait_Form
                                    Me.pictureEdit2.Properties.SizeMode = DevExpress.XtraEditors.Controls.PictureSizeMode.Clip
                                    Me.marqueeProgressBarControl1.Properties.StartColor = Color.FromArgb(2, 105, 180)
                                    Me.marqueeProgressBarControl1.Properties.EndColor = Color.FromArgb(2, 105, 180)
                                    Me.Icon = My.Resources.zaldatro_blue_white_Y37_icon
                                Case Else
                                    Me.pictureEdit2.Image = My.Resources.norvavel_logo_large
                            End Select
                    End Select
                    i += 1
                Loop
            Catch ex As Exception
                WriteLog(ProcessID, RunInfo.View.ViewName, "Error in Branding Procedure: " & ex.Message, False, "", "SplashScreen1", 3308, AppConnections.ReturnConnection(AppConnections.SelectedConnection))
            End Try
        End If
    End Sub
End Class
End Namespace
