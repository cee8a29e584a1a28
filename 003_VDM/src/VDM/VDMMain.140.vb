' Checks a connection's health and, when the check fails, decides whether to reopen it and audits
' the outcome. While it works it sets vdmr.InThread, and it drops the connection from
' vdmr.ConnectionsInHeartbeat once a failure has been dealt with. A separate handler runs speech
' transcription in the background and puts the text into the query editor.
Option Compare Text

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private Async Sub CheckConnectionHeartbeat(AConnection As ConnectionSchema)
        Try
            vdmr.InThread = True
            ' A healthy connection skips all recovery and goes straight to the image refresh.
            Dim Ok As Boolean = CheckConnection(AConnection)
            If Not Ok Then
                Dim res As Boolean = Await CheckReopeningConnection(AConnection)
                If res = True Then
                    ' The connection leaves the heartbeat set before the reopen is awaited, so it
                    ' stays out whether or not the reopen succeeds.
                    vdmr.ConnectionsInHeartbeat.Remove(AConnection)
                    Dim Result As Boolean = Await ReopenConnectionAsync(AConnection)
                    If Result Then
                        DoAudit(MasterUser, MasterView.View.ViewName, Translate(480003) & AConnection.ConnectionName, False, "", Translate(15591), 12598, AConnection)
                        ' When the reopened connection is the selected one, it is selected again
                        ' by name.
                        If AConnection.ConnectionName = vdmr.SelectedConnection Then vdmr.SetConnection(vdmr.SelectedConnection)
                    Else
                        DoAudit(MasterUser, MasterView.View.ViewName, Translate(480102) & AConnection.ConnectionName, False, "", Translate(15591), 12599, AConnection)
                        If AConnection.ConnectionName = vdmr.SelectedConnection Then vdmr.SetConnection(vdmr.SelectedConnection)
                        ' This runs only after a failed reopen, when no connections are left.
                        If vdmr.Connections.Count = 0 Then
                            DoAudit(MasterUser, MasterView.View.ViewName, Translate(480191), False, "", Translate(12980), 13654, AConnection)
                            If Not GeneralOptions.MultipleDatabase Then
                                tvFiles.Nodes.Clear()
                                tvAdvQueryFiles.Nodes.Clear()
                                tvAdvQueryFields.Nodes.Clear()
                            End If
                        End If
                    End If
                Else
                    If GeneralOptions.WriteHeartBeat Then
                        DoAudit(MasterUser, MasterView.View.ViewName, Translate(480256) & AConnection.ConnectionName, False, "", Translate(12980), 3158, AConnection)
                    End If
                    ' A declined reopen also removes the connection; the audit entry is written
                    ' only if WriteHeartBeat is set.
                    Dim removed As Boolean = vdmr.ConnectionsInHeartbeat.Remove(AConnection)
                End If
            End If
            ResetTVFilesImages()
            vdmr.InThread = False
        Catch ex As Exception
            ' Any exception removes the connection and clears InThread but skips
            ' ResetTVFilesImages.
            Dim removed As Boolean = vdmr.ConnectionsInHeartbeat.Remove(AConnection)
            DoAudit(MasterUser, MasterView.View.ViewName, Translate(480323) & ex.Message, False, "", Translate(1749), 3159, AConnection)
            vdmr.InThread = False
        End Try
    End Sub

    Private Async Sub BtnListen_Click(sender As Object, e As EventArgs) Handles BtnListen.Click
        ' A click while Listening is already true does nothing, and this handler never sets
        ' Listening back to false.
        If Not Listening Then
            BtnListen.Visible = False
            BtnListen.SendToBack()
            BtnStopListening.Visible = True
            BtnStopListening.ImageOptions.SvgImage = SvgImageCollection1(1)
            BtnStopListening.Enabled = True
            Listening = True
            ' Transcription runs on a pool thread; its text is added on a new line if the editor
            ' already holds text.
            Dim res As String = Await Task.Run(Of String)(AddressOf BridgeIt_Form.transcribe_speech)
            If RichEditNQL.Text <> "" Then
                RichEditNQL.Text = RichEditNQL.Text & vbCrLf & res
            Else
                RichEditNQL.Text = res
            End If
        End If
        ' Transcribe the speech and display the result in the textbox
    End Sub

End Class
End Namespace
