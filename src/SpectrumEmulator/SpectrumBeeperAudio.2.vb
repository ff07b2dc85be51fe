' Turns each emulated frame's beeper level changes and AY register writes into 16-bit mono PCM at
' 44.1 kHz and plays it through a NAudio BufferedWaveProvider driven by a WASAPI player.
' RenderFrame maps the frame's T-state span to sample indices counted from an audio origin
' T-state. It then samples the beeper level at each sample midpoint and integrates the AY synth
' output across each sample, optionally averaging samples together for faster playback. The
' finished block is queued, and PumpPendingAudio moves queued blocks into the provider once enough
' are buffered. All shared state is guarded by _syncRoot; Start must run before RenderFrame
' produces anything, and Stop and SetPlaybackSpeed reset the origin so the next frame
' resynchronizes.
Imports NAudio.Wave

Namespace SpectrumEmulator

    ''' <summary>Plays piecewise-constant beeper/mic/EAR bit states synchronously using WASAPI.</summary>
    Public NotInheritable Class SpectrumBeeperAudio
        Implements IDisposable

        Private Const SampleRate As Integer = 44100
        ''' <summary>
        ''' Upper limit on samples produced by one RenderFrame call; any samples past it are dropped
        ''' for that frame.
        ''' </summary>
        Private Const SamplesPerFrame As Integer = 1024
        ''' <summary>
        ''' Number of queued blocks needed before playback is started or restarted.
        ''' </summary>
        Private Const PrebufferFrameCount As Integer = 8
        ''' <summary>
        ''' Once this many blocks wait in the queue, newly rendered blocks are discarded.
        ''' </summary>
        Private Const MaxPendingAudioBlocks As Integer = 64
        ''' <summary>
        ''' Peak beeper amplitude, chosen so the beeper plus AY mix normally stays inside the 16-bit
        ''' range before clamping.
        ''' </summary>
        Private Const MaxAmplitude As Short = 9000
        Private Const AyMixAmplitude As Double = 6000.0R
        Private Const WasapiLatencyMilliseconds As Integer = 50

        ''' <summary>
        ''' Guards the queues, flags and audio origin, since RenderFrame does its per-sample work
        ''' outside the lock.
        ''' </summary>
        Private ReadOnly _syncRoot As New Object()
        Private ReadOnly _pendingAudio As New Queue(Of Short())()
        ''' <summary>
        ''' AY writes whose T-state lies beyond the last rendered sample, carried into the next
        ''' RenderFrame call.
        ''' </summary>
        Private ReadOnly _pendingAyWrites As New Queue(Of SpectrumULA128K.AyRegisterWrite)()
        Private ReadOnly _aySynth As New SpectrumAySynth()

        Private ReadOnly _audioProvider As BufferedWaveProvider
        Private ReadOnly _wasapiPlayer As WasapiPlayer

        Private _started As Boolean
        Private _disposed As Boolean
        Private _playbackPrimed As Boolean

        ''' <summary>
        ''' Long.MinValue is a sentinel meaning no origin yet; the next RenderFrame adopts its frame
        ''' start as the origin.
        ''' </summary>
        Private _audioOriginTState As Long = Long.MinValue

        ''' <summary>
        ''' Only compared in SetPlaybackSpeed to detect a change; RenderFrame takes its speed from
        ''' its own parameter.
        ''' </summary>
        Private _playbackSpeed As Integer = 1

        Public Structure SpectrumBeeperTransition
            Public ReadOnly TState As Long
            Public ReadOnly State As Byte

            Public Sub New(tStateValue As Long, stateValue As Byte)
                TState = tStateValue
                ' Only bits 3 and 4 are kept, so &HFF is stored as &H18; RenderFrame maps these
                ' four values to beeper levels.
                State = CByte(stateValue And &H18)
            End Sub
        End Structure

        Public Sub New()
            Dim waveFormat As New WaveFormat(SampleRate, 16, 1)

            ' DiscardOnBufferOverflow = False makes AddSamples throw on overflow, which is why
            ' PumpPendingAudio checks free space before adding a block.
            _audioProvider = New BufferedWaveProvider(waveFormat, TimeSpan.FromSeconds(2)) With {
                .DiscardOnBufferOverflow = False
            }

            _wasapiPlayer = New WasapiPlayerBuilder().
                WithSharedMode().
                WithEventSync().
                WithLatency(WasapiLatencyMilliseconds).
                WithMmcssThreadPriority("Pro Audio").
                Build()

            _wasapiPlayer.Init(_audioProvider)
        End Sub

        Public ReadOnly Property IsStarted As Boolean
            Get
                SyncLock _syncRoot
                    Return _started
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Drops any carried-over AY writes and resets the synth, passing the registers when
        ''' enabled and Nothing otherwise; a disposed instance is left untouched.
        ''' </summary>
        Public Sub ConfigureAy(enabled As Boolean, registers As Byte(), startTState As Long)
            SyncLock _syncRoot
                If _disposed Then
                    Return
                End If

                _pendingAyWrites.Clear()

                If enabled Then
                    _aySynth.Reset(registers)
                Else
                    _aySynth.Reset(Nothing)
                End If
            End SyncLock
        End Sub

        Public Sub SetPlaybackSpeed(value As Integer)
            ' Validation runs before the lock, so a bad value throws even after Dispose.
            If value < 1 OrElse value > 3 Then
                Throw New ArgumentOutOfRangeException(NameOf(value), value, "Playback speed must be 1, 2 or 3.")
            End If

            SyncLock _syncRoot
                If _disposed Then
                    Return
                End If

                If _playbackSpeed = value Then
                    Return
                End If

                _playbackSpeed = value

                ' Blocks already queued or buffered were compressed at the old speed, so they are
                ' discarded rather than played.
                _pendingAudio.Clear()
                _audioProvider.ClearBuffer()

                ' Reset synchronization so next render resynchronizes with audio origin.
                _audioOriginTState = Long.MinValue

                Dim wasPrimed = _playbackPrimed
                _playbackPrimed = False

                ' Clearing _playbackPrimed makes PumpPendingAudio wait for eight fresh blocks and
                ' then call Play again, which resumes the paused player.
                If wasPrimed AndAlso _wasapiPlayer.PlaybackState = PlaybackState.Playing Then
                    _wasapiPlayer.Pause()
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Does not start the WASAPI player; playback begins only once PumpPendingAudio has primed
        ''' the queue.
        ''' </summary>
        Public Sub Start()
            SyncLock _syncRoot
                ThrowIfDisposed()
                _started = True
                _audioOriginTState = Long.MinValue
                _pendingAudio.Clear()
                _pendingAyWrites.Clear()
                _audioProvider.ClearBuffer()
                _playbackPrimed = False
            End SyncLock
        End Sub

        Public Sub [Stop]()
            SyncLock _syncRoot
                If _disposed Then
                    Return
                End If

                _started = False
                _audioOriginTState = Long.MinValue
                _pendingAudio.Clear()
                _pendingAyWrites.Clear()
                _playbackPrimed = False
                _audioProvider.ClearBuffer()

                Dim playbackState = _wasapiPlayer.PlaybackState

                If playbackState <> PlaybackState.Stopped Then
                    _wasapiPlayer.Stop()
                End If

                _pendingAudio.Clear()
                _pendingAyWrites.Clear()
                _audioProvider.ClearBuffer()
                _playbackPrimed = False
            End SyncLock
        End Sub

        ''' <summary>
        ''' Transitions and ayWrites must be in ascending T-state order, because both are consumed
        ''' with forward-only indexes.
        ''' </summary>
        Public Sub RenderFrame(frameStartTState As Long,
                            frameEndTState As Long,
                            initialState As Byte,
                            transitions As SpectrumBeeperTransition(),
                            ayWrites As SpectrumULA128K.AyRegisterWrite(),
                            ayEnabled As Boolean,
                            clockTStatesPerSecond As Long,
                            playbackSpeed As Integer)

            Dim frameSamples As Integer
            Dim audioOriginTState As Long

            SyncLock _syncRoot
                ThrowIfDisposed()

                If Not _started Then
                    Return
                End If

                ' A frame starting before the origin means the T-state counter went backwards, so
                ' timing is re-anchored at that frame.
                If _audioOriginTState = Long.MinValue OrElse frameStartTState < _audioOriginTState Then
                    _audioOriginTState = frameStartTState
                End If

                audioOriginTState = _audioOriginTState
            End SyncLock

            Dim frameDurationTStates = frameEndTState - frameStartTState

            ' Zero-length or reversed frames produce nothing, but they still set the origin above.
            If frameDurationTStates <= 0 Then
                Return
            End If

            If clockTStatesPerSecond <= 0 Then
                Throw New ArgumentOutOfRangeException(NameOf(clockTStatesPerSecond))
            End If

            If playbackSpeed < 1 OrElse playbackSpeed > 3 Then
                Throw New ArgumentOutOfRangeException(NameOf(playbackSpeed))
            End If

            Dim frameStartRelativeTState As Long = frameStartTState - audioOriginTState
            Dim frameEndRelativeTState As Long = frameEndTState - audioOriginTState

            ' Sample counts are floored from the origin and then subtracted, so rounding never
            ' accumulates. For example, with a 3,500,000 Hz clock and 69,888-T-state frames, frame
            ' ends fall at samples 880 and 1761, giving 880 and then 881 samples.
            Dim totalSamplesFrameStart As Long = (frameStartRelativeTState * SampleRate) \ clockTStatesPerSecond
            Dim totalSamplesFrameEnd As Long = (frameEndRelativeTState * SampleRate) \ clockTStatesPerSecond

            frameSamples = CInt(totalSamplesFrameEnd - totalSamplesFrameStart)

            If frameSamples <= 0 Then
                Return
            End If

            If frameSamples > SamplesPerFrame Then
                frameSamples = SamplesPerFrame
            End If

            Dim audio = New Short(frameSamples - 1) {}
            Dim transitionIndex = 0
            Dim currentState As Byte = CByte(initialState And &H18)
            Dim transitionCount = If(transitions Is Nothing, 0, transitions.Length)
            Dim ayWriteIndex = 0

            Dim ayWrites_list As New List(Of SpectrumULA128K.AyRegisterWrite)()

            ' Carried-over writes go first, ahead of this frame's writes, so the list stays in
            ' time order.
            SyncLock _syncRoot
                While _pendingAyWrites.Count > 0
                    ayWrites_list.Add(_pendingAyWrites.Dequeue())
                End While
            End SyncLock

            If ayWrites IsNot Nothing Then
                ' Add writes provided in the ayWrites array
                For Each w In ayWrites
                    ayWrites_list.Add(w)
                Next
            End If

            For sampleOffset = 0 To frameSamples - 1
                Dim totalSamplesIntoFrame As Long = totalSamplesFrameStart + sampleOffset
                ' T-state at the sample's midpoint, computed as (2n+1)·clock/(2·SampleRate). For
                ' sample 0 at 3,500,000 Hz this is 3,500,000/88,200, floored to 39.
                Dim tStatesIntoFrame As Long = ((totalSamplesIntoFrame * 2 + 1) * clockTStatesPerSecond) \ (SampleRate * 2)
                Dim sampleTState As Long = audioOriginTState + tStatesIntoFrame

                ' A transition takes effect from the first sample whose midpoint is at or after
                ' its T-state.
                While transitionIndex < transitionCount AndAlso transitions(transitionIndex).TState <= sampleTState
                    currentState = transitions(transitionIndex).State
                    transitionIndex += 1
                End While

                Dim gate As Double

                ' The four bit-3/bit-4 combinations give four asymmetric levels, from -1.0 for
                ' neither bit to 1.0 for both.
                Select Case currentState And &H18
                    Case 0
                        gate = -1.0R
                    Case 8
                        gate = -0.38R
                    Case 16
                        gate = 0.74R
                    Case Else
                        gate = 1.0R
                End Select

                Dim amplitude As Double = gate * CDbl(MaxAmplitude)

                If ayEnabled Then
                    ' Sample boundaries in T-states, used to integrate the AY output over the
                    ' whole sample instead of point-sampling it.
                    Dim sampleStartTState As Long = (totalSamplesIntoFrame * clockTStatesPerSecond) \ SampleRate
                    Dim sampleEndTState As Long = ((totalSamplesIntoFrame + 1) * clockTStatesPerSecond) \ SampleRate
                    Dim sampleStartAbsoluteTState As Long = audioOriginTState + sampleStartTState
                    Dim sampleEndAbsoluteTState As Long = audioOriginTState + sampleEndTState

                    ' Apply AY writes that occurred before or at sample start
                    While ayWriteIndex < ayWrites_list.Count AndAlso ayWrites_list(ayWriteIndex).TState <= sampleStartAbsoluteTState
                        Dim pendingWrite = ayWrites_list(ayWriteIndex)
                        ayWriteIndex += 1
                        _aySynth.ApplyRegisterWrite(pendingWrite.Register, pendingWrite.Value, pendingWrite.TState)
                    End While

                    ' The sample span is split at each write inside it, and each piece is weighted
                    ' by its length. For example, with a 79-T-state span and a write 30 T-states
                    ' in, the result is (avg1·30 + avg2·49)/79.
                    Dim integrationStart As Long = sampleStartAbsoluteTState
                    Dim weightedAverageSum As Double = 0.0R
                    Dim integrationDuration As Long = sampleEndAbsoluteTState - sampleStartAbsoluteTState

                    ' Zero-length spans occur when clock/SampleRate rounds to the same T-state,
                    ' and they add no AY contribution.
                    If integrationDuration > 0 Then
                        While ayWriteIndex < ayWrites_list.Count AndAlso ayWrites_list(ayWriteIndex).TState < sampleEndAbsoluteTState
                            Dim pendingWrite = ayWrites_list(ayWriteIndex)
                            Dim segmentEnd As Long = pendingWrite.TState

                            If segmentEnd > integrationStart Then
                                weightedAverageSum += _aySynth.RenderAverage(integrationStart, segmentEnd) * (segmentEnd - integrationStart)
                            End If

                            _aySynth.ApplyRegisterWrite(pendingWrite.Register, pendingWrite.Value, segmentEnd)
                            ayWriteIndex += 1
                            integrationStart = segmentEnd
                        End While

                        If integrationStart < sampleEndAbsoluteTState Then
                            weightedAverageSum += _aySynth.RenderAverage(integrationStart, sampleEndAbsoluteTState) * (sampleEndAbsoluteTState - integrationStart)
                        End If

                        ' The AY average is scaled by AyMixAmplitude and added on top of the
                        ' beeper level.
                        amplitude += (weightedAverageSum / integrationDuration) * AyMixAmplitude
                    End If
                End If
                ' Clamped to the Int16 range so CShort cannot overflow.
                If amplitude > 32767.0R Then
                    amplitude = 32767.0R
                End If

                If amplitude < -32768.0R Then
                    amplitude = -32768.0R
                End If

                audio(sampleOffset) = CShort(amplitude)
            Next

            ' Writes not reached by the last sample are kept for the next frame; when AY is
            ' disabled they are simply dropped.
            If ayEnabled Then
                SyncLock _syncRoot
                    While ayWriteIndex < ayWrites_list.Count
                        _pendingAyWrites.Enqueue(ayWrites_list(ayWriteIndex))
                        ayWriteIndex += 1
                    End While
                End SyncLock
            End If

            ' Downsample pcm block if playback speed greater than 1.
            Dim reducedSampleCount As Integer = (frameSamples + playbackSpeed - 1) \ playbackSpeed
            ' Ceiling division, so 881 samples at speed 2 become 441 and the last output sample
            ' averages just one input sample.
            Dim compressedAudio(reducedSampleCount - 1) As Short

            If playbackSpeed = 1 Then
                Array.Copy(audio, compressedAudio, frameSamples)
            Else
                For reducedSampleIndex = 0 To reducedSampleCount - 1
                    ' Each output sample is the mean of up to playbackSpeed consecutive input
                    ' samples, which raises pitch and shortens the block.
                    Dim originalSampleIndex = reducedSampleIndex * playbackSpeed
                    Dim blockEndIndex = Math.Min(originalSampleIndex + playbackSpeed, frameSamples)
                    Dim accumulator As Long = 0
                    Dim sampleBlockCount = blockEndIndex - originalSampleIndex

                    For i = originalSampleIndex To blockEndIndex - 1
                        accumulator += audio(i)
                    Next

                    If sampleBlockCount > 0 Then
                        compressedAudio(reducedSampleIndex) = CShort(CDbl(accumulator) / CDbl(sampleBlockCount))
                    End If
                Next
            End If

            SyncLock _syncRoot
                ' State is rechecked because Stop or Dispose may have run while the block was
                ' being rendered outside the lock.
                If _disposed OrElse Not _started Then
                    Return
                End If

                If _pendingAudio.Count >= MaxPendingAudioBlocks Then
                    Return
                End If

                _pendingAudio.Enqueue(compressedAudio)
            End SyncLock

            ' Pump to the player on the calling thread.
            PumpPendingAudio()
        End Sub

        ''' <summary>
        ''' Called after every RenderFrame. It holds audio back until PrebufferFrameCount blocks are
        ''' queued, then moves whole blocks into the provider while they fit, leaving the rest
        ''' queued for the next call.
        ''' </summary>
        Private Sub PumpPendingAudio()
            Dim shouldStartPlayback As Boolean = False

            SyncLock _syncRoot
                If _disposed OrElse Not _started Then
                    Return
                End If

                If Not _playbackPrimed Then
                    If _pendingAudio.Count < PrebufferFrameCount Then
                        Return
                    End If

                    _playbackPrimed = True
                    shouldStartPlayback = True
                End If

                While _pendingAudio.Count > 0
                    Dim nextBlock = _pendingAudio.Peek()
                    Dim blockBytesLength As Integer = nextBlock.Length * 2

                    ' Blocks are never split, so a block that does not fit stays at the head of
                    ' the queue and preserves order.
                    If _audioProvider.BufferedBytes + blockBytesLength > _audioProvider.BufferLength Then
                        Exit While
                    End If

                    _pendingAudio.Dequeue()

                    Dim bytes(blockBytesLength - 1) As Byte
                    ' Copies the Short samples as raw bytes, two per sample, in the 16-bit PCM
                    ' layout the wave format declares.
                    Buffer.BlockCopy(nextBlock, 0, bytes, 0, bytes.Length)

                    _audioProvider.AddSamples(bytes, 0, bytes.Length)
                End While

                ' Play is issued only on the call that primes the queue, after the first blocks
                ' are already in the provider.
                If shouldStartPlayback AndAlso Not _disposed AndAlso _started Then
                    _wasapiPlayer.Play()
                End If
            End SyncLock
        End Sub

        Private Sub ThrowIfDisposed()
            If _disposed Then
                Throw New ObjectDisposedException(NameOf(SpectrumBeeperAudio))
            End If
        End Sub

        ''' <summary>
        ''' Errors while stopping the player are swallowed so that it is still disposed; afterwards
        ''' Start and RenderFrame throw, while the other methods return quietly.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock _syncRoot
                If _disposed Then
                    Return
                End If

                _disposed = True
                _started = False
                _audioOriginTState = Long.MinValue

                _pendingAudio.Clear()
                _pendingAyWrites.Clear()
                _playbackPrimed = False
                _audioProvider.ClearBuffer()

                Try
                    Dim playbackState = _wasapiPlayer.PlaybackState

                    If playbackState <> PlaybackState.Stopped Then
                        _wasapiPlayer.Stop()
                    End If
                Catch
                Finally
                    _audioProvider.ClearBuffer()
                    _wasapiPlayer.Dispose()
                End Try
            End SyncLock
        End Sub

    End Class
End Namespace
