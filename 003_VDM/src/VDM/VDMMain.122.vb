' Two ribbon-form handlers: one starts an elevated command shell that runs the application's own
' executable with service-uninstall arguments, and one custom-paints scheduler appointment
' backgrounds. The painting handler reads the Tu_Ngay and Den_Ngay custom fields, taking them from
' the recurrence pattern for recurring occurrences that are not exceptions. It checks whether
' those dates fall inside the appointment's span, and on a match it draws the default background
' and overlays a coloured band through app_term_Paint. Exceptions in either handler are swallowed.
Imports DevExpress.XtraBars
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraScheduler.Drawing

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private Sub BtnUninstallASService_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnUninstallASService.ItemClick
        Dim exePath As String = GetAppPath()
        Dim si As New ProcessStartInfo
        ' The "runas" verb makes Windows start Cmd elevated, so the user sees an elevation prompt
        ' before the uninstall runs.
        si.Verb = "runas"
        si.FileName = "Cmd.exe"
        ' A 64-bit process removes the service named BRATAREX and a 32-bit one removes VDM. Quotes
        ' keep paths with spaces whole, and /c closes the console when done.
        If Environment.Is64BitProcess Then

            si.Arguments = "/c " & """" & exePath & """" & " /service /uninstall BRATAREX """ & AppGlobals.Paths.ProgramData & """"


        Else
            si.Arguments = "/c " & """" & exePath & """" & " /service /uninstall VDM """ & AppGlobals.Paths.ProgramData & """"
        End If
        ' Any failure from Process.Start, including a declined elevation prompt, is discarded and
        ' the user gets no message.
        Try
            Process.Start(si)


        Catch
        End Try

    End Sub


    Private Sub ASScheduler_CustomDrawAppointmentBackground(sender As Object, e As CustomDrawObjectEventArgs) Handles ASScheduler.CustomDrawAppointmentBackground
        Try
            Dim drawAppointment As AppointmentViewInfo
            ' If ObjectInfo is not an AppointmentViewInfo, the next member access throws and the
            ' outer Catch returns without setting Handled, so the scheduler draws the default
            ' background.
            drawAppointment = TryCast(e.ObjectInfo, AppointmentViewInfo)
            ' Tu_Ngay holds semicolon-separated strings, while Den_Ngay holds plain dates compared
            ' directly against the appointment span.
            Dim Tu_Ngay As List(Of String) = SchedulerInfo.ReadCustomField(drawAppointment.Appointment.CustomFields("Tu_Ngay"))
            Dim Den_Ngay As List(Of Date) = SchedulerInfo.ReadCustomField(drawAppointment.Appointment.CustomFields("Den_Ngay"))
            Dim convert As Boolean = GetColorAppointment(drawAppointment.Appointment)
            Dim isRecurrence As Boolean = False


            ' Only an unmodified recurring occurrence takes its fields and colour flag from the
            ' pattern; an exception occurrence keeps its own values.
            If drawAppointment.Appointment.RecurrencePattern IsNot Nothing Then
                If Not drawAppointment.Appointment.IsException Then
                    isRecurrence = True
                End If
            End If
            If isRecurrence Then
                Tu_Ngay = SchedulerInfo.ReadCustomField(drawAppointment.Appointment.RecurrencePattern.CustomFields("Tu_Ngay"))

                convert = GetColorAppointment(drawAppointment.Appointment.RecurrencePattern, drawAppointment.Appointment)


                Den_Ngay = SchedulerInfo.ReadCustomField(drawAppointment.Appointment.RecurrencePattern.CustomFields("Den_Ngay"))

            End If
            If Tu_Ngay IsNot Nothing AndAlso Tu_Ngay.Count > 0 Then
                For k = 0 To Tu_Ngay.Count - 1
                    ' A limit of -1 keeps every piece. Only entries with at least three pieces are
                    ' used, and the third piece is the date; for "a;b;<date>", A(2) is "<date>".
                    ' CDate throws on unparsable text, which abandons custom drawing through the
                    ' Catch.
                    Dim A = Split(Tu_Ngay.Item(k), ";", -1, CompareMethod.Text)

                    If A.Count > 2 Then


                        Dim Ng_Huong As Date = CDate(A(2))
                        ' Both bounds are inclusive, so a date equal to Start or End counts as
                        ' inside.
                        If Ng_Huong <= drawAppointment.Appointment.End AndAlso Ng_Huong >= drawAppointment.Appointment.Start Then

                            Dim TotalHeightOfEntireAppointment As Double = 25
                            ' The default background is drawn first so the band sits on top, and
                            ' Handled then stops the scheduler from drawing over it.
                            e.DrawDefault()
                            Dim apprect As Rectangle = GetAppointmentRect(drawAppointment)
                            If convert Then
                                app_term_Paint(Brushes.YellowGreen, e.Cache, apprect, TotalHeightOfEntireAppointment)

                            Else
                                app_term_Paint(Brushes.OrangeRed, e.Cache, apprect, TotalHeightOfEntireAppointment)
                            End If

                            e.Handled = True
                            ' The first matching Tu_Ngay entry decides the colour and ends the
                            ' loop.
                            Exit For

                        Else

                            ' A non-matching entry can still paint light green here and light blue
                            ' below. The loop continues, so a later matching entry paints
                            ' yellow-green or orange-red over those bands.
                            Dim TotalHeightOfEntireAppointment As Double = 25
                            If convert Then


                                e.DrawDefault()
                                Dim apprect As Rectangle = GetAppointmentRect(drawAppointment)
                                app_term_Paint(Brushes.LightGreen, e.Cache, apprect, TotalHeightOfEntireAppointment)
                                e.Handled = True

                            End If
                            If Den_Ngay IsNot Nothing AndAlso Den_Ngay.Count > 0 Then
                                For kk = 0 To Den_Ngay.Count - 1


                                    ' The first Den_Ngay date inside the appointment span gives a
                                    ' light-blue band.
                                    If Den_Ngay.Item(kk) <= drawAppointment.Appointment.End AndAlso Den_Ngay.Item(kk) >= drawAppointment.Appointment.Start Then
                                        Dim TotalHeightOfEntireAppointment1 As Double = 25

                                        e.DrawDefault()

                                        Dim apprect As Rectangle = GetAppointmentRect(drawAppointment)

                                        app_term_Paint(Brushes.LightBlue, e.Cache, apprect, TotalHeightOfEntireAppointment1)


                                        e.Handled = True
                                        Exit For

                                    End If
                                Next
                            End If
                        End If

                    End If
                Next
            Else
                ' Without usable Tu_Ngay entries, a true colour flag gives light green. Otherwise
                ' a Den_Ngay date inside the span gives light blue, and with neither the default
                ' drawing is left alone.
                If convert Then


                    Dim TotalHeightOfEntireAppointment As Double = 25

                    e.DrawDefault()

                    Dim apprect As Rectangle = GetAppointmentRect(drawAppointment)

                    app_term_Paint(Brushes.LightGreen, e.Cache, apprect, TotalHeightOfEntireAppointment)


                    e.Handled = True
                Else
                    If Den_Ngay IsNot Nothing AndAlso Den_Ngay.Count > 0 Then
                        For kk = 0 To Den_Ngay.Count - 1


                            If Den_Ngay.Item(kk) <= drawAppointment.Appointment.End AndAlso Den_Ngay.Item(kk) >= drawAppointment.Appointment.Start Then
                                Dim TotalHeightOfEntireAppointment1 As Double = 25

                                e.DrawDefault()

                                Dim apprect2 As Rectangle = GetAppointmentRect(drawAppointment)

                                app_term_Paint(Brushes.LightBlue, e.Cache, apprect2, TotalHeightOfEntireAppointment1)


                                e.Handled = True


                                Exit For

                            End If
                        Next
                    End If
                End If
            End If

        Catch ex As Exception
        End Try

    End Sub

End Class
End Namespace
