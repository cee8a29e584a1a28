' Runs an external converter process once per call and exchanges one length-prefixed message with
' it over standard input and output. ConvertOnce writes a "LEN:" header and the UTF-8 payload,
' then closes input. It reads one ASCII header line through ReadLineAscii and, on "OKLEN:", pulls
' exactly that many bytes through ReadExact before waiting for the process to exit. Standard error
' is drained in the background from the start, so its text can be attached to each failure, which
' is logged with its own code and then thrown.
Imports System.IO
Imports System.Text

Public Module RepXConversion
    ' UTF-8 no BOM, no bundling
    Public Function ConvertOnce(codeDomText As String, converterExePath As String) As String
        Dim psi As New ProcessStartInfo() With {
        .FileName = converterExePath,
        .Arguments = "--once",
        .UseShellExecute = False,
        .RedirectStandardInput = True,
        .RedirectStandardOutput = True,
        .RedirectStandardError = True,
        .CreateNoWindow = True
    }

        Using p = Process.Start(psi)
            If p Is Nothing Then
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Failed to start converter.", False, "", "Error", 6004, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
            End If
            ' The null check above only logs, so this repeated check is what stops execution when
            ' no process was started.
            If p Is Nothing Then Throw New Exception("Failed to start converter.")
            ' Draining standard error concurrently keeps the child from stalling on a full error
            ' pipe while standard output is being read.
            Dim errTask = p.StandardError.ReadToEndAsync()

            ' Raw base streams are used so the byte count sent in the header matches exactly what
            ' is written, with no text-writer encoding in between.
            Dim inStream As Stream = p.StandardInput.BaseStream
            Dim outStream As Stream = p.StandardOutput.BaseStream

            ' ---- send request: "LEN:<bytes>\n" followed by raw UTF-8 bytes
            Dim payload As Byte() = Encoding.UTF8.GetBytes(codeDomText)
            ' The length counts bytes, not characters: "héllo" encodes to 6 bytes, giving the
            ' header "LEN:6" plus a line feed.
            Dim hdr As Byte() = Encoding.ASCII.GetBytes("LEN:" & payload.Length.ToString() & vbLf)
            inStream.Write(hdr, 0, hdr.Length)
            inStream.Write(payload, 0, payload.Length)
            inStream.Flush()
            ' Closing input marks the end of the request for the converter.
            p.StandardInput.Close() ' done sending

            ' ---- read response header line "OKLEN:<n>\n"
            Dim resp As String = ReadLineAscii(outStream)
            ' Nothing means the output ended before any header byte arrived.
            If resp Is Nothing Then
                Dim errText As String = errTask.Result
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, $"No response from converter. {errText}", False, "", "Error", 6001, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                Throw New Exception("No response. STDERR: " & errText)
            End If
            If resp.StartsWith("ERR:", StringComparison.OrdinalIgnoreCase) Then
                Dim errText As String = errTask.Result
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, $"Converter error: {resp.Substring(4)} - {errText}", False, "", "Error", 6002, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                Throw New Exception("Converter error: " & resp.Substring(4) & vbCrLf & errText)
            End If
            If Not resp.StartsWith("OKLEN:", StringComparison.OrdinalIgnoreCase) Then
                Dim errText As String = errTask.Result
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, $"Bad response: {resp} - {errText}", False, "", "Error", 6003, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                Throw New Exception("Bad response: " & resp & vbCrLf & errText)
            End If

            ' Substring(6) drops the "OKLEN:" prefix, so "OKLEN: 42" trims to 42. Text that is not
            ' a number makes Integer.Parse throw without a log entry.
            Dim len As Integer = Integer.Parse(resp.Substring(6).Trim())

            ' ---- read exactly len bytes
            Dim buf As Byte() = New Byte(0 To len - 1) {}
            ReadExact(outStream, buf, 0, len)

            p.WaitForExit()
            ' The exit code is checked only after the full payload is read, so a nonzero exit
            ' discards output that was already received.
            If p.ExitCode <> 0 Then
                Dim errText As String = errTask.Result
                GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, $"Converter failed: {errText}", False, "", "Error", 6005, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                Throw New Exception("Converter failed. STDERR: " & errText)
            End If

            Return Encoding.UTF8.GetString(buf)
        End Using
    End Function

    ' helpers (no unsafe)
    Private Function ReadLineAscii(s As Stream) As String
        Using ms As New MemoryStream()
            While True
                Dim b As Integer = s.ReadByte()
                If b < 0 Then
                    ' EOF
                    Return If(ms.Length = 0, Nothing, Encoding.ASCII.GetString(ms.ToArray()))
                End If
                If b = 10 Then Exit While ' \n
                If b <> 13 Then ms.WriteByte(CByte(b)) ' skip \r if present
            End While
            Return Encoding.ASCII.GetString(ms.ToArray())
        End Using
    End Function

    ''' <summary>
    ''' Stream.Read may return fewer bytes than asked, so the loop keeps reading until count bytes
    ''' are filled. A return of 0 means end of stream and raises EndOfStreamException.
    ''' </summary>
    Private Sub ReadExact(s As Stream, buf() As Byte, offset As Integer, count As Integer)
        Dim got As Integer = 0
        While got < count
            Dim r = s.Read(buf, offset + got, count - got)
            If r <= 0 Then Throw New EndOfStreamException("Converter output ended early.")
            got += r
        End While
    End Sub

End Module
