' Emulates a Z80 running an AY music player and turns its sound-chip and beeper port writes into
' 16-bit mono PCM at 44.1 kHz for a buffered WASAPI output. Play loads the song's memory blocks
' into a 64 KB image, with a small bootstrap at address 0 that embeds the init address and, when
' the song has one, the interrupt address. It then picks Spectrum or CPC timing and ports by
' scanning that image for PPI port code, and prefills the buffer before a background worker takes
' over. Each sample steps the CPU up to the sample's T-state, requesting an interrupt at every
' frame boundary. It then feeds the timestamped writes queued by the port handlers to the synth
' before rendering. State shared with the worker is guarded by _syncRoot, and Play calls Stop
' first so the CPU, queue and memory are rebuilt only after the previous worker has been told to
' exit and joined for up to 1.5 s.
Option Strict On
Option Explicit On
Imports System.Threading
Imports NAudio.Wave
Imports MelleTix.SpectrumEmulator

Public NotInheritable Class AyMusicPlaybackEngine
    Implements IDisposable

    ''' <summary>
    ''' Output rate, and also the divisor that maps sample indices to CPU T-states in
    ''' TryGenerateSample and FastForwardToSeconds.
    ''' </summary>
    Private Const SampleRate As Integer = 44100
    Private Const CpuClockHz As Long = 3494400
    ''' <summary>
    ''' 69888 × 50 = 3494400, so Spectrum timing raises 50 interrupts per emulated second.
    ''' </summary>
    Private Const TStatesPerInterrupt As Long = 69888
    Private Const CpcCpuClockHz As Long = 4000000
    Private Const CpcAyClockHz As Long = 1000000
    ''' <summary>
    ''' 4000000 \ 50 = 80000 T-states, keeping CPC timing at the same 50 interrupts per second.
    ''' </summary>
    Private Const CpcTStatesPerInterrupt As Long = CpcCpuClockHz \ 50
    Private Const SamplesPerChunk As Integer = 1024
    ''' <summary>
    ''' 44100 \ 4 = 11025 bytes; at 2 bytes per mono sample that is about 5512 samples, roughly 125
    ''' ms kept ahead of the player.
    ''' </summary>
    Private Const TargetBufferedBytes As Integer = SampleRate \ 4

    Private ReadOnly _syncRoot As New Object()
    Private ReadOnly _audioProvider As BufferedWaveProvider
    Private ReadOnly _wasapiPlayer As WasapiPlayer
    Private ReadOnly _synth As New SpectrumAySynth()
    ''' <summary>
    ''' Timestamped writes produced by HandlePortWrite while the CPU runs; drained in T-state order
    ''' before each rendered sample and cleared on Play and Stop.
    ''' </summary>
    Private ReadOnly _pendingWrites As New Queue(Of AyWriteEvent)()
    ''' <summary>
    ''' Upper bound &amp;HFFFF gives 65536 bytes, so every 16-bit CPU address indexes it directly.
    ''' </summary>
    Private ReadOnly _memory(&HFFFF) As Byte

    Private _cpu As Z80CPU
    Private _selectedRegister As Byte
    Private _cpcPpiPortA As Byte
    Private _cpcPpiPortC As Byte
    Private _cpcPpiControl As Byte
    ''' <summary>
    ''' Decided once per Play from the loaded image; it switches both port decoding and the clock
    ''' and frame timing.
    ''' </summary>
    Private _cpcPpiEnabled As Boolean
    Private _playbackCpuClockHz As Long = CpuClockHz
    Private _playbackTStatesPerInterrupt As Long = TStatesPerInterrupt
    Private _beeperState As Byte
    Private _song As AyFileReader.AySong
    Private _worker As Thread
    Private _running As Boolean
    Private _paused As Boolean
    Private _disposed As Boolean
    Private _finished As Boolean
    Private _sampleIndex As Long
    ''' <summary>
    ''' Absolute CPU T-state at which the next interrupt is requested; advanced by one frame period
    ''' each time one is raised.
    ''' </summary>
    Private _nextInterruptTState As Long
    ''' <summary>
    ''' Long.MaxValue marks a song with no length, which plays until stopped or until the CPU
    ''' throws.
    ''' </summary>
    Private _songEndSample As Long

    Public Sub New()
        ' With discarding off, overflowing the 2-second capacity is an error rather than a silent
        ' drop; generation stops near the 11025-byte target, far below it.
        _audioProvider = New BufferedWaveProvider(New WaveFormat(SampleRate, 16, 1), TimeSpan.FromSeconds(2)) With {
            .DiscardOnBufferOverflow = False
        }
        _wasapiPlayer = New WasapiPlayerBuilder().
            WithSharedMode().
            WithEventSync().
            WithLatency(30).
            WithMmcssThreadPriority("Pro Audio").
            Build()
        ' The player is initialized once with this provider and reused for every song; Play, Pause
        ' and Stop only change its state.
        _wasapiPlayer.Init(_audioProvider)
    End Sub

    Public ReadOnly Property IsRunning As Boolean
        Get
            SyncLock _syncRoot
                Return _running
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property IsPaused As Boolean
        Get
            SyncLock _syncRoot
                Return _paused
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property IsFinished As Boolean
        Get
            SyncLock _syncRoot
                ' Completion is reported only after generation has ended and the player has
                ' drained every queued byte.
                Return _finished AndAlso _audioProvider.BufferedBytes = 0
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property PositionSeconds As Double
        Get
            SyncLock _syncRoot
                ' Counts generated samples, not played ones, so it runs ahead of what is audible
                ' by the buffered amount.
                Return _sampleIndex / SampleRate
            End SyncLock
        End Get
    End Property

    Public Sub Play(song As AyFileReader.AySong, Optional startPositionSeconds As Double = 0.0)
        If song Is Nothing Then Throw New ArgumentNullException(NameOf(song))
        ' Stop runs before the lock is taken because it joins the worker, which needs the lock to
        ' see _running turn False.
        [Stop]()
        SyncLock _syncRoot
            ThrowIfDisposed()
            _song = song
            Array.Clear(_memory, 0, _memory.Length)

            ' Provide a safe default return target so malformed or empty files
            ' cannot jump to 0x0000 after the init routine returns.
            For index = 0 To &HFF
                _memory(index) = &HC9
            Next
            ' &H100 through &H3FFF are filled with &HFF; above &H3FFF the image stays zero until
            ' blocks are copied.
            For index = &H100 To &H3FFF
                _memory(index) = &HFF
            Next
            _memory(&H38) = &HFB ' EI
            Dim loadAddress = song.InitAddress
            ' A zero init address falls back to the first block's load address; with no blocks it
            ' stays zero.
            If loadAddress = 0 AndAlso song.MemoryBlocks.Count > 0 Then loadAddress = song.MemoryBlocks(0).Address
            ' Bytes 0 to 3 are what the CPU reaches from PC 0, with the init address stored
            ' little-endian in bytes 2 and 3, e.g. &H8000 gives &H00 then &H80.
            _memory(0) = &HF3
            _memory(1) = &HCD
            _memory(2) = CByte(loadAddress And &HFF)
            _memory(3) = CByte((loadAddress >> 8) And &HFF)
            ' Without an interrupt address a six-byte tail is written; otherwise a nine-byte tail
            ' embeds the interrupt address little-endian at bytes 9 and 10.
            If song.InterruptAddress = 0 Then
                _memory(4) = &HED
                _memory(5) = &H5E
                _memory(6) = &HFB
                _memory(7) = &H76
                _memory(8) = &H18
                _memory(9) = &HFA
            Else
                _memory(4) = &HED
                _memory(5) = &H56
                _memory(6) = &HFB
                _memory(7) = &H76
                _memory(8) = &HCD
                _memory(9) = CByte(song.InterruptAddress And &HFF)
                _memory(10) = CByte((song.InterruptAddress >> 8) And &HFF)
                _memory(11) = &H18
                _memory(12) = &HF7
            End If
            ' Blocks are copied after the bootstrap, so a block starting below &H0D overwrites
            ' part of it.
            For Each block In song.MemoryBlocks
                ' Clamps blocks that run past the top of memory: 512 bytes at &HFF00 copies only
                ' 256; an empty block copies nothing.
                Dim copyLength = Math.Min(block.Data.Length, &H10000 - block.Address)
                If copyLength > 0 Then Array.Copy(block.Data, 0, _memory, block.Address, copyLength)
            Next
            ' CPC mode needs PPI-port code for &HF4 together with &HF6 or &HF7, or a direct &HF4
            ' write with an &HF6 access, or one of the dynamic or indirect patterns; anything else
            ' keeps Spectrum timing and ports.
            _cpcPpiEnabled = (ContainsCpcPpiIoSequence(_memory, &HF4) AndAlso
                (ContainsCpcPpiIoSequence(_memory, &HF6) OrElse ContainsCpcPpiIoSequence(_memory, &HF7))) OrElse
                (ContainsPortOutSequence(_memory, &HF4) AndAlso ContainsPortAccessSequence(_memory, &HF6)) OrElse
                ContainsCpcDynamicPpiSequence(_memory) OrElse
                ContainsCpcIndirectPpiSequence(_memory)
            If _cpcPpiEnabled Then
                _playbackCpuClockHz = CpcCpuClockHz
                _playbackTStatesPerInterrupt = CpcTStatesPerInterrupt
            Else
                _playbackCpuClockHz = CpuClockHz
                _playbackTStatesPerInterrupt = TStatesPerInterrupt
            End If
            _cpu = New Z80CPU()
            ' The lambdas close over the same _memory array the bootstrap and blocks went into, so
            ' CPU writes change the image in place.
            _cpu.AttachMemory(Function(address) _memory(address), Sub(address, value) _memory(address) = value)
            _cpu.AttachIO(
                Function(port) HandlePortRead(port),
                Sub(port, value) HandlePortWrite(port, value))
            _cpu.AttachInterruptDataBus(Function() CByte(&HFF))
            _cpu.Reset()
            ' Every main and alternate register pair gets the song's high value in its upper
            ' register and its low value in the lower one.
            _cpu.A = song.HighRegisterValue
            _cpu.F = song.LowRegisterValue
            _cpu.B = song.HighRegisterValue
            _cpu.C = song.LowRegisterValue
            _cpu.D = song.HighRegisterValue
            _cpu.E = song.LowRegisterValue
            _cpu.H = song.HighRegisterValue
            _cpu.L = song.LowRegisterValue
            _cpu.APrime = song.HighRegisterValue
            _cpu.FPrime = song.LowRegisterValue
            _cpu.BPrime = song.HighRegisterValue
            _cpu.CPrime = song.LowRegisterValue
            _cpu.DPrime = song.HighRegisterValue
            _cpu.EPrime = song.LowRegisterValue
            _cpu.HPrime = song.HighRegisterValue
            _cpu.LPrime = song.LowRegisterValue
            ' The same pair as one 16-bit value: high &H12 and low &H34 give &H1234.
            _cpu.IX = CUShort((CInt(song.HighRegisterValue) << 8) Or song.LowRegisterValue)
            _cpu.IY = CUShort((CInt(song.HighRegisterValue) << 8) Or song.LowRegisterValue)
            _cpu.I = 3
            _cpu.SP = song.StackAddress
            _cpu.PC = 0
            _cpu.InterruptMode = 0
            _cpu.IFF1 = False
            _cpu.IFF2 = False
            _selectedRegister = 0
            _cpcPpiPortA = 0
            _cpcPpiPortC = 0
            _cpcPpiControl = 0
            _beeperState = 0
            _pendingWrites.Clear()
            ' The AY clock is 1 MHz for the CPC and 1747200 Hz, half of CpuClockHz, for the
            ' Spectrum.
            _synth.Reset(Nothing, _playbackCpuClockHz, If(_cpcPpiEnabled, CpcAyClockHz, 1747200L))
            _sampleIndex = 0
            ' The first interrupt is due one full frame after T-state 0, at 69888 on the Spectrum
            ' or 80000 on the CPC.
            _nextInterruptTState = _playbackTStatesPerInterrupt
            ' 882 = 44100 / 50 samples per frame, so 3000 frames end at 2,646,000 samples, i.e. 60
            ' s; a zero length never ends.
            _songEndSample = If(song.LengthFrames > 0, song.LengthFrames * 882L, Long.MaxValue)
            _finished = False
            _paused = False
            _running = True
            _audioProvider.ClearBuffer()
        End SyncLock
        ' Seeking and prefilling run under the lock, so a concurrent Stop waits for them. No
        ' worker exists yet, so nothing else is stepping the CPU.
        SyncLock _syncRoot
            If startPositionSeconds > 0 Then FastForwardToSeconds(startPositionSeconds)
            ' FillBufferToTarget takes _syncRoot again; Monitor locks are reentrant, so the nested
            ' SyncLock on this thread does not block.
            FillBufferToTarget()
        End SyncLock
        SyncLock _syncRoot
            ' If a Stop from another thread cleared _running during seeking or prefilling, neither
            ' the output nor a worker is started.
            If Not _running Then Return
            _wasapiPlayer.Play()
            _worker = New Thread(AddressOf WorkerLoop) With {
                .IsBackground = True,
                .Name = "MelleTix AY music renderer"
            }
            _worker.Start()
        End SyncLock
    End Sub

    Public Sub Pause()
        SyncLock _syncRoot
            ' Pausing twice, or pausing a stopped engine, does nothing.
            If Not _running OrElse _paused Then Return
            _paused = True
            ' Queued samples are discarded, so on resume audio continues from where the emulator
            ' had generated to, skipping what was still buffered.
            _audioProvider.ClearBuffer()
            If _wasapiPlayer.PlaybackState = PlaybackState.Playing Then _wasapiPlayer.Pause()
        End SyncLock
    End Sub

    Public Sub ResumePlayback()
        SyncLock _syncRoot
            If Not _running OrElse Not _paused Then Return
            _paused = False
            ' The worker sees _paused False on its next 10 ms poll and refills the emptied buffer.
            _audioProvider.ClearBuffer()
            If _wasapiPlayer.PlaybackState <> PlaybackState.Playing Then _wasapiPlayer.Play()
        End SyncLock
    End Sub

    Public Sub [Stop]()
        Dim workerToJoin As Thread = Nothing
        SyncLock _syncRoot
            ' With nothing running and no worker, only the output device is stopped, and after
            ' Dispose it is left alone.
            If Not _running AndAlso _worker Is Nothing Then
                If Not _disposed AndAlso _wasapiPlayer.PlaybackState <> PlaybackState.Stopped Then _wasapiPlayer.[Stop]()
                Return
            End If
            _running = False
            _paused = False
            ' The worker reference is taken and cleared under the lock, but joined outside it so
            ' the worker can take the lock, see _running False and exit.
            workerToJoin = _worker
            _worker = Nothing
        End SyncLock
        ' Joining is skipped when Stop runs on the worker thread itself, which would otherwise
        ' wait on itself; the wait is capped at 1.5 s.
        If workerToJoin IsNot Nothing AndAlso workerToJoin IsNot Thread.CurrentThread Then workerToJoin.Join(1500)
        SyncLock _syncRoot
            _audioProvider.ClearBuffer()
            If Not _disposed AndAlso _wasapiPlayer.PlaybackState <> PlaybackState.Stopped Then _wasapiPlayer.[Stop]()
            ' Leftover port writes are cleared so none carry over into the next song.
            _pendingWrites.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sleeps 10 ms per pass while paused or finished and 3 ms while the buffer holds at least the
    ''' target; otherwise it generates one 1024-sample chunk per pass.
    ''' </summary>
    Private Sub WorkerLoop()
        Try
            Do
                Dim idle = False
                SyncLock _syncRoot
                    If Not _running Then Exit Do
                    If _paused Then
                        idle = True
                    End If
                    If _finished Then
                        idle = True
                    End If
                End SyncLock
                If idle Then
                    Thread.Sleep(10)
                    Continue Do
                End If
                ' This check and GenerateAndQueueChunk run without holding _syncRoot.
                If _audioProvider.BufferedBytes < TargetBufferedBytes Then
                    ' A short or empty chunk means the song reached its end; the worker then idles
                    ' until stopped instead of exiting.
                    If Not GenerateAndQueueChunk() Then
                        SyncLock _syncRoot
                            _finished = True
                        End SyncLock
                    End If
                Else
                    Thread.Sleep(3)
                End If
            Loop
        Catch
            ' Any exception while stepping the CPU or rendering ends playback: the song is marked
            ' finished and not running, and the loop is left.
            SyncLock _syncRoot
                _finished = True
                _running = False
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Skips ahead by running the CPU without producing audio; called with _syncRoot held and
    ''' before the worker starts.
    ''' </summary>
    Private Sub FastForwardToSeconds(positionSeconds As Double)
        ' E.g. 2.5 s gives sample 110250, clamped to the song end when the song has a length.
        Dim targetSample As Long = CLng(Math.Floor(positionSeconds * SampleRate))
        If _songEndSample <> Long.MaxValue Then targetSample = Math.Min(targetSample, _songEndSample)
        If targetSample <= 0 Then Return
        ' Sample 110250 at 3494400 Hz is 8736000 T-states, exactly 125 Spectrum frames.
        Dim targetTState As Long = CLng(Math.Floor((targetSample * CDbl(_playbackCpuClockHz) / SampleRate)))
        While _cpu.TotalTStates < targetTState
            ' Interrupts fall on the same frame boundaries as in normal playback, so the player
            ' routine runs as often as it would have while playing.
            If _cpu.TotalTStates >= _nextInterruptTState Then
                _cpu.RequestInterrupt()
                _nextInterruptTState += _playbackTStatesPerInterrupt
            Else
                _cpu.Step()
            End If
        End While
        While _pendingWrites.Count > 0 AndAlso _pendingWrites.Peek().TState <= targetTState
            Dim ev = _pendingWrites.Dequeue()
            If ev.IsBeeper Then _beeperState = ev.Value Else _synth.ApplyRegisterWrite(ev.Register, ev.Value, ev.TState)
        End While
        ' Called for its effect on the synth state at targetTState; the returned sample is
        ' discarded.
        _synth.RenderSample(targetTState)
        ' Playback resumes from the target sample, so PositionSeconds jumps there.
        _sampleIndex = targetSample
    End Sub

    ''' <summary>
    ''' Stops at the target or at the song end, whichever comes first.
    ''' </summary>
    Private Sub FillBufferToTarget()
        While _audioProvider.BufferedBytes < TargetBufferedBytes
            If Not GenerateAndQueueChunk() Then
                SyncLock _syncRoot
                    _finished = True
                End SyncLock
                Exit While
            End If
        End While
    End Sub

    Private Function GenerateAndQueueChunk() As Boolean
        ' 1024 samples × 2 bytes = 2048 bytes per chunk.
        Dim buffer(SamplesPerChunk * 2 - 1) As Byte
        Dim byteCount = 0
        For index = 0 To SamplesPerChunk - 1
            Dim sample As Short
            If Not TryGenerateSample(sample) Then Exit For
            ' Little-endian 16-bit PCM: -1 becomes &HFFFF and is written as &HFF, &HFF.
            Dim value = CInt(sample) And &HFFFF
            buffer(byteCount) = CByte(value And &HFF)
            buffer(byteCount + 1) = CByte((value >> 8) And &HFF)
            byteCount += 2
        Next
        ' A partial last chunk is still queued so the song's tail is heard.
        If byteCount > 0 Then _audioProvider.AddSamples(buffer, 0, byteCount)
        ' True only for a full chunk; if the song ends exactly on a chunk boundary, the next call
        ' yields zero bytes and returns False.
        Return byteCount = buffer.Length
    End Function

    Private Function TryGenerateSample(ByRef sample As Short) As Boolean
        ' Floored sample time in T-states: sample 1 is 79 on the Spectrum (3494400 / 44100 ≈
        ' 79.24) and 90 on the CPC.
        Dim sampleTState = CLng(Math.Floor((_sampleIndex * CDbl(_playbackCpuClockHz)) / SampleRate))
        ' Past the song length no sample is produced and _sampleIndex stops advancing.
        If _sampleIndex >= _songEndSample Then Return False
        ' The CPU runs until it reaches or passes sampleTState, one Step at a time, requesting an
        ' interrupt whenever a frame boundary has been reached.
        While _cpu.TotalTStates < sampleTState
            If _cpu.TotalTStates >= _nextInterruptTState Then
                _cpu.RequestInterrupt()
                _nextInterruptTState += _playbackTStatesPerInterrupt
            Else
                _cpu.Step()
            End If
        End While
        ' Only writes made up to this sample's T-state are applied; writes from stepping past it
        ' stay queued for the next sample, and each keeps its own TState for the synth.
        While _pendingWrites.Count > 0 AndAlso _pendingWrites.Peek().TState <= sampleTState
            Dim ev = _pendingWrites.Dequeue()
            If ev.IsBeeper Then _beeperState = ev.Value Else _synth.ApplyRegisterWrite(ev.Register, ev.Value, ev.TState)
        End While
        Dim ay = _synth.RenderSample(sampleTState)
        Dim beeper As Double
        ' Bits 3 and 4 of the last beeper write select one of four fixed levels; with no beeper
        ' writes, as in CPC mode, the state stays 0 and the term is a steady -9000.
        Select Case _beeperState And &H18
            Case 0 : beeper = -1.0
            Case &H8 : beeper = -0.38
            Case &H10 : beeper = 0.74
            Case Else : beeper = 1.0
        End Select
        ' Beeper weighs 9000 and AY 6000: beeper &H10 (0.74) with ay 0.5 gives 6660 + 3000 = 9660.
        Dim mixed = CInt(beeper * 9000 + ay * 6000)
        ' With the beeper term at most ±9000, clamping only acts when the AY value's magnitude
        ' exceeds about 3.96.
        If mixed > Short.MaxValue Then mixed = Short.MaxValue
        If mixed < Short.MinValue Then mixed = Short.MinValue
        sample = CShort(mixed)
        _sampleIndex += 1
        Return True
    End Function

    ''' <summary>
    ''' In CPC mode the PPI ports return their last written values; every other read, and every
    ''' Spectrum read, returns &amp;HFF.
    ''' </summary>
    Private Function HandlePortRead(port As UShort) As Byte
        If _cpcPpiEnabled Then
            Select Case GetCpcPpiPort(port)
                Case &HF4
                    Return _cpcPpiPortA
                Case &HF6
                    Return _cpcPpiPortC
                Case &HF7
                    Return _cpcPpiControl
            End Select
        End If
        Return &HFF
    End Function

    ''' <summary>
    ''' In CPC mode port C bits 7–6 act on the value latched in port A: &amp;HC0 selects the
    ''' register from its low nibble, &amp;H80 queues it as data; other patterns only store port C.
    ''' </summary>
    Private Sub HandlePortWrite(port As UShort, value As Byte)
        Dim cpcPort = 0
        If _cpcPpiEnabled Then cpcPort = GetCpcPpiPort(port)
        Select Case cpcPort
            Case &HF4
                _cpcPpiPortA = value
            Case &HF6
                _cpcPpiPortC = value
                Select Case value And &HC0
                    Case &H80
                        ' Registers above 13 are ignored, so only 0 to 13 reach the synth.
                        If _selectedRegister <= 13 Then _pendingWrites.Enqueue(New AyWriteEvent() With {.TState = _cpu.TotalTStates, .Register = _selectedRegister, .Value = _cpcPpiPortA})
                    Case &HC0
                        _selectedRegister = CByte(_cpcPpiPortA And &HF)
                End Select
            Case &HF7
                _cpcPpiControl = value
            ' Reached for every Spectrum port, and in CPC mode for ports that are not PPI ports.
            Case 0
                ' On the Spectrum an even port is the beeper, and only bits 3–4 are kept.
                If Not _cpcPpiEnabled AndAlso (port And CUShort(1)) = 0 Then
                    _pendingWrites.Enqueue(New AyWriteEvent() With {
                        .TState = _cpu.TotalTStates,
                        .Value = CByte(value And &H18),
                        .IsBeeper = True
                    })
                Else
                    ' Spectrum-style AY decoding: port &HFFFD masks to &HC001 and selects a
                    ' register, &HBFFD masks to &H8001 and writes data; even ports never match.
                    Select Case CInt(port) And &HC003
                        Case &HC001
                            _selectedRegister = CByte(value And &HF)
                        Case &H8001
                            If _selectedRegister <= 13 Then _pendingWrites.Enqueue(New AyWriteEvent() With {.TState = _cpu.TotalTStates, .Register = _selectedRegister, .Value = value})
                    End Select
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The high byte is checked first, so &amp;HF6F4 reports &amp;HF6; a port with neither byte in
    ''' &amp;HF4, &amp;HF6 or &amp;HF7 gives 0.
    ''' </summary>
    Private Shared Function GetCpcPpiPort(port As UShort) As Integer
        Select Case (CInt(port) >> 8) And &HFF
            Case &HF4, &HF6, &HF7
                Return (CInt(port) >> 8) And &HFF
        End Select
        Select Case CInt(port) And &HFF
            Case &HF4, &HF6, &HF7
                Return CInt(port) And &HFF
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Matches &amp;H06 then portHighByte with an &amp;HED port I/O pair within the next 8 bytes,
    ''' stopping at a later &amp;H06; or &amp;H01 with portHighByte two bytes on and such a pair
    ''' within 5 bytes.
    ''' </summary>
    Private Shared Function ContainsCpcPpiIoSequence(memory() As Byte, portHighByte As Byte) As Boolean
        For index = 0 To memory.Length - 4
            If memory(index) = &H6 AndAlso memory(index + 1) = portHighByte Then
                Dim lastSearch = Math.Min(memory.Length - 1, index + 10)
                For cursor = index + 2 To lastSearch - 1
                    If memory(cursor) = &HED AndAlso IsZ80PortIoOpcode(memory(cursor + 1)) Then Return True
                    If cursor > index + 2 AndAlso memory(cursor) = &H6 Then Exit For
                Next
            End If
            If memory(index) = &H1 AndAlso memory(index + 2) = portHighByte Then
                Dim lastSearch = Math.Min(memory.Length - 1, index + 8)
                For cursor = index + 3 To lastSearch - 1
                    If memory(cursor) = &HED AndAlso IsZ80PortIoOpcode(memory(cursor + 1)) Then Return True
                Next
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Matches &amp;H11 with &amp;HF4 two bytes on and &amp;H42 three on, then needs within 16
    ''' bytes both a port I/O pair and an &amp;H01 … &amp;HF6 sequence followed by a pair within 9
    ''' bytes.
    ''' </summary>
    Private Shared Function ContainsCpcIndirectPpiSequence(memory() As Byte) As Boolean
        For index = 0 To memory.Length - 12
            If memory(index) = &H11 AndAlso memory(index + 2) = &HF4 AndAlso memory(index + 3) = &H42 Then
                Dim hasPortDataWrite = False
                Dim hasAddressSelectWrite = False
                Dim lastSearch = Math.Min(memory.Length - 1, index + 20)
                For cursor = index + 4 To lastSearch - 1
                    If memory(cursor) = &HED AndAlso IsZ80PortIoOpcode(memory(cursor + 1)) Then hasPortDataWrite = True
                    If memory(cursor) = &H1 AndAlso memory(cursor + 2) = &HF6 Then
                        Dim addressSearch = Math.Min(memory.Length - 1, cursor + 12)
                        For addressCursor = cursor + 3 To addressSearch - 1
                            If memory(addressCursor) = &HED AndAlso IsZ80PortIoOpcode(memory(addressCursor + 1)) Then
                                hasAddressSelectWrite = True
                                Exit For
                            End If
                        Next
                    End If
                Next
                If hasPortDataWrite AndAlso hasAddressSelectWrite Then Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' After &amp;H06 &amp;HF4, counts port I/O pairs in the next 16 bytes, skipping both bytes of
    ''' each; three or more, one being &amp;HED &amp;H49, are required.
    ''' </summary>
    Private Shared Function ContainsCpcDynamicPpiSequence(memory() As Byte) As Boolean
        For index = 0 To memory.Length - 12
            If memory(index) = &H6 AndAlso memory(index + 1) = &HF4 Then
                Dim cursor = index + 2
                Dim lastSearch = Math.Min(memory.Length - 1, index + 18)
                Dim hasResponseRead = False
                Dim portIoCount = 0
                While cursor < lastSearch
                    If memory(cursor) = &HED AndAlso IsZ80PortIoOpcode(memory(cursor + 1)) Then
                        portIoCount += 1
                        If memory(cursor + 1) = &H49 Then hasResponseRead = True
                        cursor += 2
                    Else
                        cursor += 1
                    End If
                End While
                If hasResponseRead AndAlso portIoCount >= 3 Then Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' The 16 second bytes accepted after &amp;HED; ContainsPortOutSequence and
    ''' ContainsPortAccessSequence use narrower sets instead.
    ''' </summary>
    Private Shared Function IsZ80PortIoOpcode(opcode As Byte) As Boolean
        Select Case opcode
            Case &H40, &H41, &H48, &H49, &H50, &H51, &H58, &H59, &H60, &H61, &H68, &H69, &H70, &H71, &H78, &H79
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Shared Function ContainsPortOutSequence(memory() As Byte, portHighByte As Byte) As Boolean
        For index = 0 To memory.Length - 4
            If memory(index) = &H6 AndAlso memory(index + 1) = portHighByte AndAlso memory(index + 2) = &HED AndAlso memory(index + 3) = &H79 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Like the first branch of ContainsCpcPpiIoSequence, but with a 6-byte window and only
    ''' &amp;H78 or &amp;H79 after &amp;HED.
    ''' </summary>
    Private Shared Function ContainsPortAccessSequence(memory() As Byte, portHighByte As Byte) As Boolean
        For index = 0 To memory.Length - 4
            If memory(index) = &H6 AndAlso memory(index + 1) = portHighByte Then
                Dim lastSearch = Math.Min(memory.Length - 1, index + 8)
                For cursor = index + 2 To lastSearch - 1
                    If memory(cursor) = &HED AndAlso (memory(cursor + 1) = &H78 OrElse memory(cursor + 1) = &H79) Then Return True
                    If cursor > index + 2 AndAlso memory(cursor) = &H6 Then Exit For
                Next
            End If
        Next
        Return False
    End Function

    Private Sub ThrowIfDisposed()
        If _disposed Then Throw New ObjectDisposedException(NameOf(AyMusicPlaybackEngine))
    End Sub

    ''' <summary>
    ''' Stop runs first so the worker has exited or been given up on before the player is disposed;
    ''' a second call finds _disposed set and returns.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
        SyncLock _syncRoot
            If _disposed Then Return
            _disposed = True
            _wasapiPlayer.Dispose()
        End SyncLock
    End Sub

    ''' <summary>
    ''' One queued write: with IsBeeper set, Value holds the beeper bits and Register is unused;
    ''' otherwise Register 0–13 and Value go to the synth at TState.
    ''' </summary>
    Private NotInheritable Class AyWriteEvent
        Public Property TState As Long
        Public Property Register As Byte
        Public Property Value As Byte
        Public Property IsBeeper As Boolean
    End Class
End Class
