' STAND-IN: not NAudio. NAudio 3 (WasapiPlayer, WasapiPlayerBuilder, BufferedWaveProvider(format,
' TimeSpan)) targets net9.0 only and cannot be loaded by this net48 program, and the sound card is a
' device. This file gives exactly the NAudio.Wave members MelleTix calls. The player stands in for
' the sound card: while Playing it reads the provider on its own thread at the format's real-time
' byte rate and drops the bytes, so the callers' buffers drain and their timing holds.
Imports System
Imports System.Threading

Namespace NAudio.Wave

    Public Class WaveFormat
        Public ReadOnly Property SampleRate As Integer
        Public ReadOnly Property BitsPerSample As Integer
        Public ReadOnly Property Channels As Integer

        ''' <summary>
        ''' This stub accepts any channel count. NAudio's WaveFormat constructor throws
        ''' ArgumentOutOfRangeException when channels is below 1.
        ''' </summary>
        Public Sub New(rate As Integer, bits As Integer, channels As Integer)
            SampleRate = rate
            BitsPerSample = bits
            Me.Channels = channels
        End Sub

        Public ReadOnly Property BlockAlign As Integer
            Get
                Return Channels * (BitsPerSample \ 8)
            End Get
        End Property

        Public ReadOnly Property AverageBytesPerSecond As Integer
            Get
                Return SampleRate * BlockAlign
            End Get
        End Property
    End Class

    Public Interface IWaveProvider
        ReadOnly Property WaveFormat As WaveFormat
        Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
    End Interface

    Public Enum PlaybackState
        Stopped
        Playing
        Paused
    End Enum

    ''' <summary>A ring buffer of bytes whose capacity the TimeSpan sets at the format's byte rate.</summary>
    Public Class BufferedWaveProvider
        Implements IWaveProvider

        Private ReadOnly _format As WaveFormat
        Private ReadOnly _buffer As Byte()
        Private ReadOnly _lock As New Object()
        Private _readPos As Integer
        Private _count As Integer

        Public Property DiscardOnBufferOverflow As Boolean

        Public Sub New(format As WaveFormat, bufferDuration As TimeSpan)
            _format = format
            Dim length As Integer = CInt(format.AverageBytesPerSecond * bufferDuration.TotalSeconds)
            _buffer = New Byte(Math.Max(length - length Mod format.BlockAlign, format.BlockAlign) - 1) {}
        End Sub

        Public ReadOnly Property WaveFormat As WaveFormat Implements IWaveProvider.WaveFormat
            Get
                Return _format
            End Get
        End Property

        Public ReadOnly Property BufferLength As Integer
            Get
                Return _buffer.Length
            End Get
        End Property

        Public ReadOnly Property BufferedBytes As Integer
            Get
                SyncLock _lock
                    Return _count
                End SyncLock
            End Get
        End Property

        Public Sub AddSamples(buffer As Byte(), offset As Integer, count As Integer)
            SyncLock _lock
                ' When the samples don't fit and overflow isn't discarded, this stub throws before
                ' storing any of them. NAudio's BufferedWaveProvider first writes the part that
                ' fits and then throws "Buffer full".
                If _count + count > _buffer.Length Then
                    If Not DiscardOnBufferOverflow Then Throw New InvalidOperationException("Buffer full")
                    count = _buffer.Length - _count
                End If
                For i As Integer = 0 To count - 1
                    _buffer((_readPos + _count + i) Mod _buffer.Length) = buffer(offset + i)
                Next
                _count += count
            End SyncLock
        End Sub

        Public Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer Implements IWaveProvider.Read
            SyncLock _lock
                Dim available As Integer = Math.Min(count, _count)
                For i As Integer = 0 To available - 1
                    buffer(offset + i) = _buffer((_readPos + i) Mod _buffer.Length)
                Next
                _readPos = (_readPos + available) Mod _buffer.Length
                _count -= available
                Array.Clear(buffer, offset + available, count - available)
            End SyncLock
            Return count
        End Function

        Public Sub ClearBuffer()
            SyncLock _lock
                _readPos = 0
                _count = 0
            End SyncLock
        End Sub
    End Class

    Public Class WasapiPlayerBuilder
        Private _latencyMilliseconds As Integer = 30

        Public Function WithSharedMode() As WasapiPlayerBuilder
            Return Me
        End Function

        Public Function WithEventSync() As WasapiPlayerBuilder
            Return Me
        End Function

        Public Function WithLatency(milliseconds As Integer) As WasapiPlayerBuilder
            _latencyMilliseconds = milliseconds
            Return Me
        End Function

        Public Function WithMmcssThreadPriority(taskName As String) As WasapiPlayerBuilder
            Return Me
        End Function

        Public Function Build() As WasapiPlayer
            Return New WasapiPlayer(_latencyMilliseconds)
        End Function
    End Class

    ''' <summary>The stand-in sound card: consumes the provider's bytes in real time.</summary>
    Public Class WasapiPlayer
        Implements IDisposable

        Private ReadOnly _periodMilliseconds As Integer
        Private _source As IWaveProvider
        Private _thread As Thread
        Private _state As Integer = PlaybackState.Stopped

        Friend Sub New(latencyMilliseconds As Integer)
            _periodMilliseconds = Math.Max(5, latencyMilliseconds \ 3)
        End Sub

        Public ReadOnly Property PlaybackState As PlaybackState
            Get
                Return CType(Volatile.Read(_state), PlaybackState)
            End Get
        End Property

        Public Sub Init(source As IWaveProvider)
            _source = source
        End Sub

        Public Sub Play()
            If _source Is Nothing Then Throw New InvalidOperationException("Not initialised")
            Volatile.Write(_state, PlaybackState.Playing)
            If _thread Is Nothing Then
                _thread = New Thread(AddressOf Render) With {.IsBackground = True, .Name = "Sound card stand-in"}
                _thread.Start()
            End If
        End Sub

        Public Sub Pause()
            If PlaybackState = PlaybackState.Playing Then Volatile.Write(_state, PlaybackState.Paused)
        End Sub

        Public Sub [Stop]()
            Volatile.Write(_state, PlaybackState.Stopped)
            Dim t As Thread = _thread
            If t IsNot Nothing AndAlso t IsNot Thread.CurrentThread Then t.Join()
            _thread = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
        End Sub

        Private Sub Render()
            Dim format As WaveFormat = _source.WaveFormat
            Dim clock As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
            Dim consumed As Long = 0
            Dim scratch As Byte() = New Byte(format.AverageBytesPerSecond - 1) {}
            While PlaybackState <> PlaybackState.Stopped
                If PlaybackState = PlaybackState.Playing Then
                    Dim due As Long = CLng(clock.Elapsed.TotalSeconds * format.AverageBytesPerSecond)
                    Dim count As Integer = CInt(Math.Min(due - consumed, scratch.Length))
                    count -= count Mod format.BlockAlign
                    If count > 0 Then
                        _source.Read(scratch, 0, count)
                        consumed += count
                    End If
                Else
                    ' Paused: the clock stands still.
                    consumed = CLng(clock.Elapsed.TotalSeconds * format.AverageBytesPerSecond)
                End If
                Thread.Sleep(_periodMilliseconds)
            End While
        End Sub
    End Class

End Namespace
