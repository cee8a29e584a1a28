' Records microphone audio as a WAV file held in memory: StartRecording replaces the stream and
' writer, each capture callback appends its buffer under a lock, and StopAndGetAudioBytes stops
' capture, releases the writer and returns the stream's bytes. The lock is shared by the capture
' callback and the stop path, so writes and flush or release never overlap.
Imports NAudio.Wave

Public Class AudioCaptureSource
    Implements IDisposable

    ''' <summary>
    ''' Capture is 16 kHz, 16-bit mono, in 100 ms buffers, so each callback carries about 16000 × 2
    ''' × 0.1 = 3200 bytes.
    ''' </summary>
    Private ReadOnly _waveIn As New WaveInEvent() With {
        .WaveFormat = New WaveFormat(16000, 16, 1),
        .BufferMilliseconds = 100
    }

    Private _waveStream As New IO.MemoryStream()
    Private _writer As WaveFileWriter
    Private _isRecording As Boolean
    Private ReadOnly _writerLock As New Object()

    Public Sub New()
        AddHandler _waveIn.DataAvailable, AddressOf OnDataAvailable
    End Sub

    Public Sub StartRecording()
        If _isRecording Then Return
        ' Each start discards the previous stream, so bytes from an earlier recording that were
        ' not fetched are lost.
        _writer?.Dispose()
        _waveStream?.Dispose()
        _waveStream = New IO.MemoryStream()
        _writer = New WaveFileWriter(_waveStream, _waveIn.WaveFormat)
        _isRecording = True
        _waveIn.StartRecording()
    End Sub

    Public Sub StopRecording()
        If _isRecording Then
            _waveIn.StopRecording()
            _isRecording = False
        End If
        SyncLock _writerLock
            _writer?.Flush()
        End SyncLock
    End Sub

    Public Function StopAndGetAudioBytes() As Byte()
        StopRecording()
        SyncLock _writerLock
            _writer?.Dispose()
            _writer = Nothing
        End SyncLock
        Return If(_waveStream Is Nothing, Array.Empty(Of Byte)(), _waveStream.ToArray())
    End Function

    Public ReadOnly Property AudioStream As IO.Stream
        Get
            ' The stream is rewound on every read of the property, so readers always start at the
            ' WAV header.
            If _waveStream IsNot Nothing AndAlso _waveStream.CanSeek Then _waveStream.Position = 0
            Return _waveStream
        End Get
    End Property

    Private Sub OnDataAvailable(sender As Object, e As WaveInEventArgs)
        SyncLock _writerLock
            ' Buffers that arrive after stopping, or after the writer was released, are dropped.
            If Not _isRecording OrElse _writer Is Nothing Then Return
            _writer.Write(e.Buffer, 0, e.BytesRecorded)
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            StopRecording()
        Catch ex As Exception
        End Try
        RemoveHandler _waveIn.DataAvailable, AddressOf OnDataAvailable
        _writer?.Dispose()
        _waveIn.Dispose()
        _waveStream?.Dispose()
    End Sub

End Class
