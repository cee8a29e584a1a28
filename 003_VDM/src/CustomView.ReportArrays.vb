' Copies blocks of lines from a text file into a ViewInfo, where each block sits between a start
' marker line and an end marker line delimited by "!!". All three methods scan the same way: they
' read every line, split it on "!!", and when the second field is a known start tag they collect
' the following lines until the exact end marker. Visualize and finished-report blocks replace a
' whole list on the report. Sub-report blocks are loaded as an XtraReport to get their name, that
' name is added to ReportsSaved, and the block replaces any sub report with the same name.
' Failures are logged through WriteLog with a numeric code.
Option Compare Text

Imports System.IO
Imports DevExpress.XtraReports.UI

Partial Module CustomView

    Public Sub UpdateVisualizeDataArray(ByVal Report As ViewInfo)

        ' Only a name other than a single space is read; a missing file makes ReadAllLines throw,
        ' and the outer handler logs it.
        If CQVFileName <> " " Then
            Dim LineCounter As Integer = 0

            ' 1a. read CQV file
            Dim s() As String
            Try
                s = File.ReadAllLines(CQVFileName)
                ' 1b. add array items to new ArrayList()
                Dim t As New ArrayList
                Dim totalCount As Integer = s.Length
                Dim line As String()
                For Each f In s
                    t.Add(f)
                Next

                ' read arraylist (new)
                Try
                    While LineCounter < totalCount
                        ' A marker line such as "!!StartVisualizeData!!" splits into "",
                        ' "StartVisualizeData" and "", so it has three fields and line(1) holds
                        ' the tag; ordinary content lines usually give fewer fields.
                        line = Split(t(LineCounter), "!!", , CompareMethod.Text)

                        ' see if start sub
                        If line.Count > 2 Then

                            ' Option Compare Text makes this tag test, and the end-marker test,
                            ' ignore case.
                            If line(1) = "StartVisualizeData" Then
                                LineCounter += 1
                                ' A fresh list is made for each start block, so if the file holds
                                ' several blocks, only the last one survives.
                                Report.Visualize = New ArrayList()
                                ' The end marker must fill the whole line; if it never appears,
                                ' the index runs past the list and the inner handler logs the
                                ' error, leaving the list partly filled.
                                Do Until t(LineCounter) = "!!EndVisualizeData!!"
                                    Report.Visualize.Add(t(LineCounter))
                                    LineCounter += 1
                                Loop
                            End If

                        End If

                        ' After a block, this steps past its end marker line; otherwise it moves
                        ' on to the next line.
                        LineCounter += 1
                    End While

                Catch ex As Exception
                    WriteLog(ProcessID, RunInfo.View.ViewName, "Error updating Visualize Report Array. " & ex.Message, False, "", "Error", 3180, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                End Try

            Catch ex As Exception
                WriteLog(ProcessID, RunInfo.View.ViewName, "Error updating Visualize Report Array. " & ex.Message, False, "", "Error", 3181, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Works the same way as UpdateVisualizeDataArray, but fills FinishedReport from the
    ''' StartFinishedReport and EndFinishedReport markers.
    ''' </summary>
    Public Sub UpdateFinishedReportArray(ByVal Report As ViewInfo)

        If CQVFileName <> " " Then
            Dim LineCounter As Integer = 0

            ' 1a. read CQV file
            Dim s() As String
            Try
                s = File.ReadAllLines(CQVFileName)
                ' 1b. add array items to new ArrayList()
                Dim t As New ArrayList
                Dim totalCount As Integer = s.Length
                Dim line As String()
                For Each f In s
                    t.Add(f)
                Next

                ' read arraylist (new)
                Try
                    While LineCounter < totalCount
                        line = Split(t(LineCounter), "!!", , CompareMethod.Text)

                        ' see if start sub
                        If line.Count > 2 Then

                            If line(1) = "StartFinishedReport" Then
                                LineCounter += 1
                                Report.FinishedReport = New ArrayList()
                                Do Until t(LineCounter) = "!!EndFinishedReport!!"
                                    Report.FinishedReport.Add(t(LineCounter))
                                    LineCounter += 1
                                Loop
                            End If

                        End If

                        LineCounter += 1
                    End While

                Catch ex As Exception
                    WriteLog(ProcessID, RunInfo.View.ViewName, "Error updating Finished Report Array. " & ex.Message, False, "", "Error", 3182, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                End Try

            Catch ex As Exception
                WriteLog(ProcessID, RunInfo.View.ViewName, "Error updating Finished Report Array. " & ex.Message, False, "", "Error", 3183, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reads the file given by Name rather than CQVFileName; each sub-report block in that file
    ''' adds or replaces one entry.
    ''' </summary>
    Public Sub AddSubReportArray(ByVal Report As ViewInfo, ByVal Name As String)

        If Name <> " " Then
            Dim LineCounter As Integer = 0

            ' 1a. read CQV file
            Dim s() As String
            Try
                s = File.ReadAllLines(Name)
                ' 1b. add array items to new ArrayList()
                Dim t As New ArrayList
                Dim totalCount As Integer = s.Length
                Dim line As String()
                For Each f In s
                    t.Add(f)
                Next

                ' read arraylist (new)
                Try
                    While LineCounter < totalCount
                        line = Split(t(LineCounter), "!!", , CompareMethod.Text)

                        ' see if start sub
                        If line.Count > 2 Then

                            ' find Sub Report
                            If line(1) = "StartSubReport" Then
                                LineCounter += 1
                                Dim sr As FRSubReport = New FRSubReport()
                                Do Until t(LineCounter) = "!!EndSubReport!!"
                                    sr.Report.Add(t(LineCounter))
                                    LineCounter += 1
                                Loop

                                ' The sub report's name comes from its loaded layout, and Using
                                ' disposes the report once the name has been read.
                                Using xRpt As XtraReport = ReportLayoutLoader.LoadReportXtraReport(sr.Report)
                                    sr.Name = xRpt.Name
                                End Using
                                ' The name is recorded whether the entry is new or replaces an
                                ' existing one.
                                ReportsSaved.Add(sr.Name)

                                ' remove if exists yet
                                For i = Report.SubReports.Count - 1 To 0 Step -1
                                    If sr.Name = Report.SubReports(i).Name Then Report.SubReports.RemoveAt(i)
                                Next

                                ' The new sub report is appended, so a replaced report moves to
                                ' the end of SubReports.
                                Report.SubReports.Add(sr)
                            End If
                        End If
                        LineCounter += 1
                    End While

                Catch ex As Exception
                    ' Sub reports added before the failure stay in SubReports.
                    WriteLog(ProcessID, RunInfo.View.ViewName, "Error adding Sub Report Array. " & ex.Message, False, "", "Error", 3183, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                End Try

            Catch ex As Exception
                WriteLog(ProcessID, RunInfo.View.ViewName, "Error adding Sub Report Array. " & ex.Message, False, "", "Error", 3184, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            End Try
        End If
    End Sub
End Module
