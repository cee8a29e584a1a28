' Writes the scheduler job's pivot grid (VDMMain.pvtDetails) to disk in each output format that
' the SchedulerPivot settings enable, in a fixed order: CSV, DOCX, HTML, MHT, PDF, RTF, text,
' XLSX, then XLS. For each format, CreateFileName builds a path, and the grid is exported either
' directly or through a temporary print document. The resulting path is stored on that format's
' settings and appended to FileList, and when AttachFiles is set it is also registered with
' SchedulerPixie for the job's email. Each format runs in its own Try block, so a failed export is
' logged and the remaining formats still run. Success is logged with codes 3061 to 3069, a
' per-format failure with 3021 to 3029, and an outer failure with 3030.
Imports System.Data.Common
Imports VB = Microsoft.VisualBasic
Imports System.Drawing.Printing
Imports DevExpress.XtraPrinting
Imports System.IO
Imports DevExpress.XtraPrintingLinks
Imports DevExpress.XtraEditors
Imports VDM.VDMLicensingService

Namespace VDM
Partial Public Class SchedulerExecution


    ''' <summary>
    ''' Does nothing unless SchedulerPivot.Enabled is set. Every step reads state the class holds
    ''' outside this method: the pivot grid, FileList, LogLoc, AttachFiles, SchedulerPixie and the
    ''' selected connection. These must be ready before the call, because a missing FileList or job
    ''' would fail the whole run through the outer handler.
    ''' </summary>
    Private Sub ExportPivot()
        Try
            ' Inside this block, every leading-dot member refers to the scheduler's pivot export
            ' settings. The same applies inside the per-format blocks, except where a nested With
            ' on an options object takes over.
            With SchedulerPivot

                If .Enabled Then

                    ' Counts every enabled pivot run, including runs that stop at the no-data
                    ' check below.
                    VDMUsage.SchedulerPivot += 1

                    ' VB gives And and AndAlso equal precedence, so this reads as (IsMasterDetail
                    ' AndAlso SummaryCount = 0) And DetailCount = 0. The run stops only for a
                    ' master-detail job with zero summary rows and zero detail rows. For example,
                    ' SummaryCount 0 with DetailCount 3 still exports, and a job that is not
                    ' master-detail exports even an empty grid.
                    If IsMasterDetail AndAlso SchedulerPixie.SummaryCount = 0 And SchedulerPixie.DetailCount = 0 Then
                        ' The skip is counted separately and logged with code 10052. No files are
                        ' written and FileList is left untouched.
                        VDMUsage.SchedulerNoDataNoExport += 1
                        Data.WriteLogging(LogLoc, SchedulerPixie.SchedulerJob.Job.JobName, "No Data to Export", False, "", "ExportPivot", 10052, SelectedConnection.ReturnConnection(SelectedConnection.SelectedConnection))
                        Exit Sub
                    End If


                    ' One variable is reused by every format. Each block assigns it at the start
                    ' of its Try and adds it to FileList only after the export call returns. So a
                    ' block that throws before that point never lists a path, even though FName
                    ' may still hold the previous block's value.
                    Dim FName As String


                    If .CSV.Enabled Then

                        Try

                            ' The type label is the only argument that changes from block to
                            ' block. All formats therefore share the same base name, export
                            ' location and date settings.
                            FName = CreateFileName(.FileName, .ExportLocation, .AddDateBefore, .AddDateAfter, .DateFormat, "CSV File", .DateValue)

                            ' The preview path builds a print document from the grid and exports
                            ' that document. Otherwise, the grid control exports itself directly
                            ' with the same options object.
                            If .UsePreviewExport = True Then

                                ' Each preview export creates a fresh PrintingSystem, so each
                                ' format's document is independent of the others. The system and
                                ' the composite link are disposed right after the file is written.
                                Dim thisLink As CompositeLink = New CompositeLink(New DevExpress.XtraPrinting.PrintingSystem())
                                Dim m_pcl As PrintableComponentLink = New PrintableComponentLink()

                                ' The link prints the pivot control itself, so the document
                                ' reflects the grid's current data and layout at the moment of
                                ' export.
                                m_pcl.Component = VDMMain.pvtDetails

                                With m_pcl
                                    Dim LinkNo = thisLink.Links.Add(m_pcl)
                                End With

                                ' The CSV settings' Options object controls the output on both the
                                ' preview path and the direct path.
                                thisLink.ExportToCsv(FName, .CSV.Options)
                                thisLink.PrintingSystem.Dispose()
                                thisLink.Dispose()

                            Else

                                VDMMain.pvtDetails.ExportToCsv(FName, .CSV.Options)

                            End If

                            ' These lines run only when the export call returned without throwing.
                            ' The format's FName and FileList therefore hold only paths whose
                            ' export completed.
                            .CSV.FName = FName
                            FileList.Add(FName)
                            ' With AttachFiles set, the file is also registered with
                            ' SchedulerPixie under the job's SSJobName, once per successful
                            ' format.
                            If AttachFiles Then SchedulerPixie.AddMasterEmailFile(SchedulerPixie.SchedulerJob.Job.SSJobName, FName)

                            ' Logs success with code 3061 for CSV. The later formats use 3062 to
                            ' 3069 in block order.
                            Data.WriteLogging(LogLoc, SchedulerPixie.SchedulerJob.Job.JobName, "File Exported " & FName, False, "", "ExportPivot", 3061, SelectedConnection.ReturnConnection(SelectedConnection.SelectedConnection))
                        Catch ex As Exception
                            ' A failure anywhere in the CSV steps is logged with code 3021 and
                            ' swallowed. The DOCX block and the later blocks still run.
                            Data.WriteLogging(LogLoc, SchedulerPixie.SchedulerJob.Job.JobName, ex.Message, False, "", "ExportPivot", 3021, SelectedConnection.ReturnConnection(SelectedConnection.SelectedConnection))
                        End Try

                    End If


                    ' DOCX follows the same sequence as CSV: build the path, export by preview or
                    ' directly, record, optionally attach, and log. It uses codes 3062 for success
                    ' and 3022 for failure.
                    If .DOCX.Enabled Then

                        Try

                            FName = CreateFileName(.FileName, .ExportLocation, .AddDateBefore, .AddDateAfter, .DateFormat, "DOCX File", .DateValue)

                            If .UsePreviewExport = True Then

                                Dim thisLink As CompositeLink = New CompositeLink(New DevExpress.XtraPrinting.PrintingSystem())
                                Dim m_pcl As PrintableComponentLink = New PrintableComponentLink()

                                m_pcl.Component = VDMMain.pvtDetails

                                With m_pcl
                                    thisLink.Links.Add(m_pcl)
                                End With

                                ' The DOCX settings' Options object is passed on the preview path
                                ' here and on the direct path below.
                                thisLink.ExportToDocx(FName, .DOCX.Options)
                                thisLink.PrintingSystem.Dispose()
                                thisLink.Dispose()


                            Else

                                VDMMain.pvtDetails.ExportToDocx(FName, .DOCX.Options)

                            End If

                            ' The path is recorded on the DOCX settings only after the export
                            ' returned, in the same way as the CSV block.
                            .DOCX.FName = FName
                            FileList.Add(FName)
                            If AttachFiles Then SchedulerPixie.AddMasterEmailFile(SchedulerPixie.SchedulerJob.Job.SSJobName, FName)

                            Data.WriteLogging(LogLoc, SchedulerPixie.SchedulerJob.Job.JobName, "File Exported " & FName, False, "", "ExportPivot", 3062, SelectedConnection.ReturnConnection(SelectedConnection.SelectedConnection))
                        Catch ex As Exception
                            Data.WriteLogging(LogLoc, SchedulerPixie.SchedulerJob.Job.JobName, ex.Message, False, "", "ExportPivot", 3022, SelectedConnection.ReturnConnection(SelectedConnection.SelectedConnection))
                        End Try

                    End If

                    ' HTML runs the same sequence and logs 3063 on success or 3023 on failure.
                    If .HTML.Enabled Then

                        Try

                            FName = CreateFileName(.FileName, .ExportLocation, .AddDateBefore, .AddDateAfter, .DateFormat, "HTML File", .DateValue)

                            If .UsePreviewExport = True Then

                                Dim thisLink As CompositeLink = New CompositeLink(New DevExpress.XtraPrinting.PrintingSystem())
                                Dim m_pcl As PrintableComponentLink = New PrintableComponentLink()

                                m_pcl.Component = VDMMain.pvtDetails

                                With m_pcl
                                    Dim LinkNo = thisLink.Links.Add(m_pcl)
                                End With

                                ' The exported document is the printed layout of the pivot grid,
                                ' shaped by the HTML settings' Options.
                                thisLink.ExportToHtml(FName, .HTML.Options)
                                thisLink.PrintingSystem.Dispose()
                                thisLink.Dispose()

                            Else

                                VDMMain.pvtDetails.ExportToHtml(FName, .HTML.Options)

                            End If

                            .HTML.FName = FName
                            FileList.Add(FName)
                            If AttachFiles Then SchedulerPixie.AddMasterEmailFile(SchedulerPixie.SchedulerJob.Job.SSJobName, FName)

                            Data.WriteLogging(LogLoc, SchedulerPixie.SchedulerJob.Job.JobName, "File Exported " & FName, False, "", "ExportPivot", 3063, SelectedConnection.ReturnConnection(SelectedConnection.SelectedConnection))
                        Catch ex As Exception
                            Data.WriteLogging(LogLoc, SchedulerPixie.SchedulerJob.Job.JobName, ex.Message, False, "", "ExportPivot", 3023, SelectedConnection.ReturnConnection(SelectedConnection.SelectedConnection))
                        End Try

                    End If

                    ' MHT runs the same sequence and logs 3064 on success or 3024 on failure.
                    If .MHT.Enabled Then

                        Try

                            FName = CreateFileName(.FileName, .ExportLocation, .AddDateBefore, .AddDateAfter, .DateFormat, "MHT File", .DateValue)


                            If .UsePreviewExport = True Then

                                Dim thisLink As CompositeLink = New CompositeLink(New DevExpress.XtraPrinting.PrintingSystem())
                                Dim m_pcl As PrintableComponentLink = New PrintableComponentLink()

                                m_pcl.Component = VDMMain.pvtDetails

                                With m_pcl
                                    Dim LinkNo = thisLink.Links.Add(m_pcl)
                                End With

                                thisLink.ExportToMht(FName, .MHT.Options)
                                thisLink.PrintingSystem.Dispose()
                                thisLink.Dispose()

                            Else

                                VDMMain.pvtDetails.ExportToMht(FName, .MHT.Options)

                            End If

                            ' Records the MHT path for this run. FileList grows by one entry per
                            ' successful format.
                            .MHT.FName = FName
                            FileList.Add(FName)
                            If AttachFiles Then SchedulerPixie.AddMasterEmailFile(SchedulerPixie.SchedulerJob.Job.SSJobName, FName)

                            Data.WriteLogging(LogLoc, SchedulerPixie.SchedulerJob.Job.JobName, "File Exported " & FName, False, "", "ExportPivot", 3064, SelectedConnection.ReturnConnection(SelectedConnection.SelectedConnection))
                        Catch ex As Exception
                            Data.WriteLogging(LogLoc, SchedulerPixie.SchedulerJob.Job.JobName, ex.Message, False, "", "ExportPivot", 3024, SelectedConnection.ReturnConnection(SelectedConnection.SelectedConnection))
                        End Try

                    End If

                    ' PDF runs the same sequence and logs 3065 on success or 3025 on failure.
                    If .PDF.Enabled Then

                        Try

                            FName = CreateFileName(.FileName, .ExportLocation, .AddDateBefore, .AddDateAfter, .DateFormat, "PDF File", .DateValue)

                            If .UsePreviewExport = True Then

                                Dim thisLink As CompositeLink = New CompositeLink(New DevExpress.XtraPrinting.PrintingSystem())
                                Dim m_pcl As PrintableComponentLink = New PrintableComponentLink()

                                m_pcl.Component = VDMMain.pvtDetails

                                With m_pcl
                                    thisLink.Links.Add(m_pcl)
                                End With

                                ' The PDF settings' Options object controls the output on the
                                ' preview path. The direct path below passes the same object.
                                thisLink.ExportToPdf(FName, .PDF.Options)
                                thisLink.PrintingSystem.Dispose()
                                thisLink.Dispose()

                            Else

                                VDMMain.pvtDetails.ExportToPdf(FName, .PDF.Options)

                            End If


                            .PDF.FName = FName
                            FileList.Add(FName)
                            If AttachFiles Then SchedulerPixie.AddMasterEmailFile(SchedulerPixie.SchedulerJob.Job.SSJobName, FName)

                            Data.WriteLogging(LogLoc, SchedulerPixie.SchedulerJob.Job.JobName, "File Exported " & FName, False, "", "ExportPivot", 3065, SelectedConnection.ReturnConnection(SelectedConnection.SelectedConnection))
                        Catch ex As Exception
                            Data.WriteLogging(LogLoc, SchedulerPixie.SchedulerJob.Job.JobName, ex.Message, False, "", "ExportPivot", 3025, SelectedConnection.ReturnConnection(SelectedConnection.SelectedConnection))
                        End Try

                    End If

                    ' RTF runs the same sequence and logs 3066 on success or 3026 on failure.
                    If .RTF.Enabled Then

                        Try

                            FName = CreateFileName(.FileName, .ExportLocation, .AddDateBefore, .AddDateAfter, .DateFormat, "RTF File", .DateValue)

                            If .UsePreviewExport = True Then

                                Dim thisLink As CompositeLink = New CompositeLink(New DevExpress.XtraPrinting.PrintingSystem())
                                Dim m_pcl As PrintableComponentLink = New PrintableComponentLink()

                                m_pcl.Component = VDMMain.pvtDetails

                                With m_pcl
                                    Dim LinkNo = thisLink.Links.Add(m_pcl)
                                End With

                                thisLink.ExportToRtf(FName, .RTF.Options)
                                thisLink.PrintingSystem.Dispose()
                                thisLink.Dispose()

                            Else

                                VDMMain.pvtDetails.ExportToRtf(FName)

                            End If

                            ' Recording the path and adding it to FileList happen only after
                            ' either export call returned.
                            .RTF.FName = FName
                            FileList.Add(FName)
                            If AttachFiles Then SchedulerPixie.AddMasterEmailFile(SchedulerPixie.SchedulerJob.Job.SSJobName, FName)

                            Data.WriteLogging(LogLoc, SchedulerPixie.SchedulerJob.Job.JobName, "File Exported " & FName, False, "", "ExportPivot", 3066, SelectedConnection.ReturnConnection(SelectedConnection.SelectedConnection))
                        Catch ex As Exception
                            Data.WriteLogging(LogLoc, SchedulerPixie.SchedulerJob.Job.JobName, ex.Message, False, "", "ExportPivot", 3026, SelectedConnection.ReturnConnection(SelectedConnection.SelectedConnection))
                        End Try

                    End If

                    ' The text format is labelled "TXT File" for CreateFileName. It logs 3067 on
                    ' success or 3027 on failure.
                    If .Text.Enabled Then

                        Try

                            FName = CreateFileName(.FileName, .ExportLocation, .AddDateBefore, .AddDateAfter, .DateFormat, "TXT File", .DateValue)

                            If .UsePreviewExport = True Then

                                Dim thisLink As CompositeLink = New CompositeLink(New DevExpress.XtraPrinting.PrintingSystem())
                                Dim m_pcl As PrintableComponentLink = New PrintableComponentLink()

                                m_pcl.Component = VDMMain.pvtDetails

                                With m_pcl
                                    Dim LinkNo = thisLink.Links.Add(m_pcl)
                                End With

                                ' The Text settings' Options object controls the output on both
                                ' paths.
                                thisLink.ExportToText(FName, .Text.Options)
                                thisLink.PrintingSystem.Dispose()
                                thisLink.Dispose()

                            Else

                                VDMMain.pvtDetails.ExportToText(FName, .Text.Options)

                            End If

                            .Text.FName = FName
                            FileList.Add(FName)
                            If AttachFiles Then SchedulerPixie.AddMasterEmailFile(SchedulerPixie.SchedulerJob.Job.SSJobName, FName)

                            Data.WriteLogging(LogLoc, SchedulerPixie.SchedulerJob.Job.JobName, "File Exported " & FName, False, "", "ExportPivot", 3067, SelectedConnection.ReturnConnection(SelectedConnection.SelectedConnection))
                        Catch ex As Exception
                            Data.WriteLogging(LogLoc, SchedulerPixie.SchedulerJob.Job.JobName, ex.Message, False, "", "ExportPivot", 3027, SelectedConnection.ReturnConnection(SelectedConnection.SelectedConnection))
                        End Try

                    End If

                    ' XLSX runs the same sequence and logs 3068 on success or 3028 on failure. Its
                    ' options carry EncryptionOptions, which both export paths receive.
                    If .XLSX.Enabled Then

                        Try

                            FName = CreateFileName(.FileName, .ExportLocation, .AddDateBefore, .AddDateAfter, .DateFormat, "XLSX File", .DateValue)

                            With .XLSX.Options
                                .EncryptionOptions.Password = SchedulerPivot.XLSX.Options.EncryptionOptions.Password
                                .EncryptionOptions.Type = SchedulerPivot.XLSX.Options.EncryptionOptions.Type
                            End With


                            If .UsePreviewExport = True Then

                                Dim thisLink As CompositeLink = New CompositeLink(New DevExpress.XtraPrinting.PrintingSystem())
                                Dim m_pcl As PrintableComponentLink = New PrintableComponentLink()

                                m_pcl.Component = VDMMain.pvtDetails

                                With m_pcl
                                    Dim LinkNo = thisLink.Links.Add(m_pcl)
                                End With

                                ' The whole XLSX options object, including EncryptionOptions, goes
                                ' to the preview export. The direct export below receives the same
                                ' object.
                                thisLink.ExportToXlsx(FName, .XLSX.Options)
                                thisLink.PrintingSystem.Dispose()
                                thisLink.Dispose()

                            Else

                                VDMMain.pvtDetails.ExportToXlsx(FName, .XLSX.Options)

                            End If

                            .XLSX.FName = FName
                            FileList.Add(FName)
                            If AttachFiles Then SchedulerPixie.AddMasterEmailFile(SchedulerPixie.SchedulerJob.Job.SSJobName, FName)

                            Data.WriteLogging(LogLoc, SchedulerPixie.SchedulerJob.Job.JobName, "File Exported " & FName, False, "", "ExportPivot", 3068, SelectedConnection.ReturnConnection(SelectedConnection.SelectedConnection))
                        Catch ex As Exception
                            Data.WriteLogging(LogLoc, SchedulerPixie.SchedulerJob.Job.JobName, ex.Message, False, "", "ExportPivot", 3028, SelectedConnection.ReturnConnection(SelectedConnection.SelectedConnection))
                        End Try

                    End If


                    ' XLS is the last format attempted. It logs 3069 on success or 3029 on
                    ' failure, and its options also carry EncryptionOptions.
                    If .XLS.Enabled Then

                        Try

                            FName = CreateFileName(.FileName, .ExportLocation, .AddDateBefore, .AddDateAfter, .DateFormat, "XLS File", .DateValue)

                            With .XLS.Options
                                .EncryptionOptions.Password = SchedulerPivot.XLS.Options.EncryptionOptions.Password
                                .EncryptionOptions.Type = SchedulerPivot.XLS.Options.EncryptionOptions.Type
                            End With


                            If .UsePreviewExport = True Then

                                Dim thisLink As CompositeLink = New CompositeLink(New DevExpress.XtraPrinting.PrintingSystem())
                                Dim m_pcl As PrintableComponentLink = New PrintableComponentLink()

                                m_pcl.Component = VDMMain.pvtDetails

                                With m_pcl
                                    Dim LinkNo = thisLink.Links.Add(m_pcl)
                                End With

                                ' The preview export for XLS uses the same options object that the
                                ' direct branch passes to the grid.
                                thisLink.ExportToXls(FName, .XLS.Options)
                                thisLink.PrintingSystem.Dispose()
                                thisLink.Dispose()

                            Else
                                VDMMain.pvtDetails.ExportToXls(FName, .XLS.Options)
                            End If


                            ' After this block, FileList holds each successfully exported path of
                            ' this run in CSV-to-XLS order. Failed formats are absent.
                            .XLS.FName = FName
                            FileList.Add(FName)
                            If AttachFiles Then SchedulerPixie.AddMasterEmailFile(SchedulerPixie.SchedulerJob.Job.SSJobName, FName)

                            Data.WriteLogging(LogLoc, SchedulerPixie.SchedulerJob.Job.JobName, "File Exported " & FName, False, "", "ExportPivot", 3069, SelectedConnection.ReturnConnection(SelectedConnection.SelectedConnection))
                        Catch ex As Exception
                            Data.WriteLogging(LogLoc, SchedulerPixie.SchedulerJob.Job.JobName, ex.Message, False, "", "ExportPivot", 3029, SelectedConnection.ReturnConnection(SelectedConnection.SelectedConnection))
                        End Try

                    End If

                End If

            End With

        Catch ex As Exception
            ' Catches errors raised outside the per-format handlers, such as reading
            ' SchedulerPivot, the usage counter or the no-data check, and logs them with code
            ' 3030. Reaching this handler abandons any formats not yet attempted.
            Data.WriteLogging(LogLoc, SchedulerPixie.SchedulerJob.Job.JobName, ex.Message, False, "", "ExportPivot", 3030, SelectedConnection.ReturnConnection(SelectedConnection.SelectedConnection))
        End Try

    End Sub


End Class
End Namespace
