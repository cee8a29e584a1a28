' Records microphone input into memory as raw 16 kHz 16-bit mono PCM with no WAV header. The
' constructor hooks the capture callback, StartRecording swaps in a fresh buffer, and each
' callback appends samples to it.
Imports NAudio.Wave

Namespace VDM
Public Class AudioCaptureSource
    Implements IDisposable

    Private waveIn As WaveInEvent
    Private capturedAudio As System.IO.MemoryStream

    Public Sub New()
        waveIn = New WaveInEvent() With {
            .WaveFormat = New WaveFormat(16000, 16, 1) ' 數據快. 16bit, 單聲道
        }
        capturedAudio = New System.IO.MemoryStream()

        AddHandler waveIn.DataAvailable, AddressOf OnDataAvailable
    End Sub

    Public Sub StartRecording()
        ' Replacing the stream makes each recording start empty, so earlier audio is dropped.
        capturedAudio = New System.IO.MemoryStream()
        waveIn.StartRecording()
    End Sub

    Public Sub StopRecording()
        waveIn.StopRecording()
    End Sub

    Public ReadOnly Property AudioStream As System.IO.Stream
        Get
            ' After writing, the position sits at the end, so readers may need to seek to zero
            ' first.
            Return capturedAudio
        End Get
    End Property

    Private Sub OnDataAvailable(ByVal sender As Object, ByVal e As WaveInEventArgs)
        ' Only the first BytesRecorded bytes of the buffer hold new samples.
        capturedAudio.Write(e.Buffer, 0, e.BytesRecorded)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        waveIn.Dispose()
        capturedAudio.Dispose()
    End Sub

End Class
End Namespace
