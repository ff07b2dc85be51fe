' Turns each emulated frame's beeper level changes and AY register writes into a block of 16-bit
' mono PCM at 44.1 kHz, and feeds the blocks through a BufferedWaveProvider to a WASAPI player.
' RenderFrame maps the frame's T-state range onto sample ticks counted from a shared origin
' T-state. It mixes the beeper level with the AY output averaged over each sample, averages groups
' of samples at higher playback speeds, and queues the block. PumpPendingAudio then moves queued
' blocks into the provider and starts playback once enough blocks are waiting. Start must be
' called before frames produce audio, and Stop, SetPlaybackSpeed and Dispose reset the origin,
' queues and priming, all under one lock object.
Imports NAudio.Wave

Namespace SpectrumEmulator

    ' Renders the beeper and AY output of each emulated frame into 16-bit PCM
    ' blocks and feeds them to a buffered WASAPI shared-mode player.
    Public NotInheritable Class SpectrumBeeperAudio
        Implements IDisposable

        ''' <summary>
        ''' One beeper level change: the value in State takes effect at the absolute T-state in
        ''' TState, and RenderFrame expects an array of these in ascending TState order.
        ''' </summary>
        Public Structure SpectrumBeeperTransition

            Public ReadOnly TState As Long
            Public ReadOnly State As Byte

            Public Sub New(tStateValue As Long, stateValue As Byte)
                TState = tStateValue
                ' Only bits 3 and 4 are kept, so State is always 0, 8, 16 or 24, which are the
                ' four cases RenderFrame maps to output levels.
                State = CByte(stateValue And 24)
            End Sub

        End Structure


        Private Const FallbackSampleRate As Integer = 44100
        ''' <summary>
        ''' Size of the reusable render buffer; a frame that spans more sample ticks than this is
        ''' cut to this many samples.
        ''' </summary>
        Private Const SamplesPerFrame As Integer = 1024
        ''' <summary>
        ''' Number of queued blocks PumpPendingAudio waits for before it starts, or restarts,
        ''' playback.
        ''' </summary>
        Private Const PrebufferFrameCount As Integer = 4
        ''' <summary>
        ''' RenderFrame drops the oldest queued blocks so that no more than this many wait at once.
        ''' </summary>
        Private Const MaxPendingAudioBlocks As Integer = 6
        ''' <summary>
        ''' Peak beeper contribution before the AY output is added; the mixed sample is still
        ''' clamped to the Short range.
        ''' </summary>
        Private Const MaxAmplitude As Short = 9000S
        Private Const AyMixAmplitude As Double = 6000
        ' Output is rendered on a fixed 44.1 kHz timebase; WASAPI shared mode
        ' takes care of the device mix format.
        Private Const WasapiLatencyMilliseconds As Integer = 30

        ''' <summary>
        ''' Guards the fields below that more than one thread can reach, including the AY synth and
        ''' the scratch list used while rendering.
        ''' </summary>
        Private ReadOnly _syncRoot As New Object
        Private ReadOnly _pendingAudio As New Queue(Of Short())
        ' AY register writes not yet reached by the rendered samples. They are
        ' carried over to the next frame so each one is applied at its own T-state.
        Private ReadOnly _pendingAyWrites As New Queue(Of SpectrumULA128K.AyRegisterWrite)
        ''' <summary>
        ''' Reused on every RenderFrame call; its samples are copied into a fresh array before
        ''' anything is queued.
        ''' </summary>
        Private ReadOnly _sampleBuffer(SamplesPerFrame - 1) As Short
        ''' <summary>
        ''' Scratch list that merges carried-over and new AY writes for one frame, cleared at the
        ''' start of each render.
        ''' </summary>
        Private ReadOnly _frameAyWrites As New List(Of SpectrumULA128K.AyRegisterWrite)
        Private ReadOnly _aySynth As New SpectrumAySynth
        Private ReadOnly _sampleRate As Integer
        Private ReadOnly _outputMixFormatDescription As String
        Private ReadOnly _audioProvider As BufferedWaveProvider
        Private ReadOnly _wasapiPlayer As WasapiPlayer
        Private _started As Boolean
        Private _disposed As Boolean
        ''' <summary>
        ''' Set once playback has been started for the current run of blocks; whenever buffers are
        ''' dropped it is cleared so PumpPendingAudio waits again for PrebufferFrameCount blocks.
        ''' </summary>
        Private _playbackPrimed As Boolean
        ''' <summary>
        ''' Long.MinValue means no origin yet, so the next RenderFrame takes its frame start as the
        ''' origin.
        ''' </summary>
        Private _audioOriginTState As Long = Long.MinValue
        ' Playback speed last set through SetPlaybackSpeed (1 to 3).
        Private _playbackSpeed As Integer = 1

        Public Sub New()
            _sampleRate = FallbackSampleRate
            _outputMixFormatDescription = "44100 Hz, 16-bit, mono PCM (WASAPI shared-mode output)"

            Dim outputFormat As New WaveFormat(_sampleRate, 16, 1)
            ' A 120 ms buffer at 88,200 bytes per second holds 10,584 bytes; with
            ' DiscardOnBufferOverflow off, adding past that limit throws instead of dropping data,
            ' which is why PumpPendingAudio checks for room first.
            _audioProvider = New BufferedWaveProvider(outputFormat, TimeSpan.FromMilliseconds(120)) With {
                    .DiscardOnBufferOverflow = False
                }

            _wasapiPlayer = New WasapiPlayerBuilder().
                    WithSharedMode().
                    WithEventSync().
                    WithLatency(WasapiLatencyMilliseconds).
                    WithMmcssThreadPriority("Pro Audio").
                    Build()
            ' The player pulls its samples from _audioProvider, so everything that is heard must
            ' be added through it.
            _wasapiPlayer.Init(_audioProvider)
        End Sub

        Public ReadOnly Property IsStarted As Boolean
            Get
                SyncLock _syncRoot
                    Return _started
                End SyncLock
            End Get
        End Property

        ' The output sample rate is fixed. Callers pass the exact T-state range
        ' that each rendered frame covers.
        Public ReadOnly Property OutputSampleRate As Integer
            Get
                Return _sampleRate
            End Get
        End Property

        Public ReadOnly Property OutputMixFormatDescription As String
            Get
                Return _outputMixFormatDescription
            End Get
        End Property

        ''' <summary>
        ''' Carried AY writes are discarded because they belong to the timeline before the reset;
        ''' when AY is disabled the synth is reset with no register values.
        ''' </summary>
        Public Sub ConfigureAy(enabled As Boolean, registers() As Byte, startTState As Long)
            SyncLock _syncRoot
                If _disposed Then
                    Exit Sub
                End If

                _pendingAyWrites.Clear()

                If enabled Then
                    _aySynth.Reset(registers, 3494400L, 1747200L)
                    Exit Sub
                End If

                _aySynth.Reset(Nothing, 3494400L, 1747200L)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Only records the speed and resets the buffers; the averaging itself uses the
        ''' playbackSpeed argument passed to RenderFrame. The range check runs before the lock, so
        ''' an invalid value throws even after Dispose.
        ''' </summary>
        Public Sub SetPlaybackSpeed(value As Integer)
            If value < 1 OrElse value > 3 Then
                Throw New ArgumentOutOfRangeException(NameOf(value), value, "Playback speed must be 1, 2 or 3.")
            End If
            SyncLock _syncRoot
                If _disposed Then
                    Exit Sub
                End If
                If _playbackSpeed = value Then
                    Exit Sub
                End If
                _playbackSpeed = value
                ' Drop everything already buffered - blocks queued at the old speed
                ' would play back with the wrong timing.
                _pendingAudio.Clear()
                _audioProvider.ClearBuffer()
                ' Re-anchor origin so that subsequent timing arithmetic stays aligned.
                _audioOriginTState = Long.MinValue
                ' The next PumpPendingAudio sees priming cleared, waits for fresh blocks and calls
                ' Play again after this pause.
                Dim wasPrimed As Boolean = _playbackPrimed
                _playbackPrimed = False
                If wasPrimed AndAlso _wasapiPlayer.PlaybackState = PlaybackState.Playing Then
                    _wasapiPlayer.Pause()
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Throws after Dispose. Clearing the origin and queues makes the first rendered frame
        ''' start a new timeline, and playback waits for new blocks to be prebuffered.
        ''' </summary>
        Public Sub Start()
            SyncLock _syncRoot
                ThrowIfDisposed
                _started = True
                _audioOriginTState = Long.MinValue
                _pendingAudio.Clear()
                _pendingAyWrites.Clear()
                _audioProvider.ClearBuffer()
                _playbackPrimed = False
            End SyncLock
        End Sub

        ''' <summary>
        ''' Unlike Start, returns silently after Dispose instead of throwing.
        ''' </summary>
        Public Sub [Stop]()
            SyncLock _syncRoot
                If _disposed Then
                    Exit Sub
                End If

                _started = False
                _audioOriginTState = Long.MinValue
                _pendingAudio.Clear()
                _pendingAyWrites.Clear()
                _playbackPrimed = False
                _audioProvider.ClearBuffer()

                If _wasapiPlayer.PlaybackState <> PlaybackState.Stopped Then
                    _wasapiPlayer.Stop()
                End If

                ' Clear everything again once the player has stopped.
                _pendingAudio.Clear()
                _pendingAyWrites.Clear()
                _audioProvider.ClearBuffer()
                _playbackPrimed = False
            End SyncLock
        End Sub

        ''' <summary>
        ''' All T-states passed in, for the frame bounds, the transitions and the AY writes, are
        ''' absolute. Returns without output when not started, when the range is empty or when it
        ''' covers no whole sample tick; throws after Dispose, on a clock that is not positive, or
        ''' on a speed outside 1 to 3.
        ''' </summary>
        Public Sub RenderFrame(frameStartTState As Long,
                               frameEndTState As Long,
                               initialState As Byte,
                               transitions() As SpectrumBeeperTransition,
                               ayWrites() As SpectrumULA128K.AyRegisterWrite,
                               ayEnabled As Boolean,
                               clockTStatesPerSecond As Long,
                               playbackSpeed As Integer)
            Dim audioOriginTState As Long
            SyncLock _syncRoot
                ThrowIfDisposed

                If Not _started Then
                    Exit Sub
                End If

                ' The origin comes from the first frame after a reset, and again whenever a frame
                ' starts before it, for example when the T-state counter goes back.
                If _audioOriginTState = Long.MinValue OrElse frameStartTState < _audioOriginTState Then
                    _audioOriginTState = frameStartTState
                End If
                audioOriginTState = _audioOriginTState

            End SyncLock

            Dim timelineEndTState As Long = frameEndTState - frameStartTState
            If timelineEndTState <= 0 Then
                Exit Sub
            End If

            If clockTStatesPerSecond <= 0 Then
                Throw New ArgumentOutOfRangeException(NameOf(clockTStatesPerSecond))
            End If
            If playbackSpeed < 1 OrElse playbackSpeed > 3 Then
                Throw New ArgumentOutOfRangeException(NameOf(playbackSpeed))
            End If

            Dim frameTimelineStartNS As Long = frameStartTState - audioOriginTState
            Dim frameTimelineEndNS As Long = frameEndTState - audioOriginTState
            ' Sample ticks are floored from the offset since the origin, so when frames are
            ' contiguous one frame's end tick equals the next frame's start tick and the blocks
            ' join without gaps or overlaps. Example with a 3,500,000 T-state clock: offsets
            ' 70,000 to 140,000 map to ticks 882 and 1,764, giving 882 samples.
            Dim startSampleTick As Long = frameTimelineStartNS * _sampleRate \ clockTStatesPerSecond
            Dim sampleCount As Integer = CInt(frameTimelineEndNS * _sampleRate \ clockTStatesPerSecond - startSampleTick)
            If sampleCount <= 0 Then
                Exit Sub
            End If

            ' Ticks past this limit are not rendered, and AY writes that only they would have
            ' reached are carried over below.
            If sampleCount > SamplesPerFrame Then
                sampleCount = SamplesPerFrame
            End If

            Dim outputBuffer() As Short = _sampleBuffer
            Dim transitionIndex As Integer = 0
            ' Level before the first transition, masked the same way as the transition states.
            Dim transitionState As Byte = CByte(initialState And 24)
            Dim transitionCount As Integer = If(transitions Is Nothing, 0, transitions.Length)

            ' Bresenham stepping keeps integer division out of the inner loop.
            Dim denominator As Long = 2L * _sampleRate
            ' Example with a 3,500,000 clock: the step is 79 whole T-states and the remainder step
            ' is 32,200 out of 88,200, so every few samples the midpoint moves on by 80 instead.
            Dim sampleTickStep As Long = clockTStatesPerSecond \ _sampleRate
            Dim sampleTickRemainderStep As Long = (2L * clockTStatesPerSecond) Mod denominator

            ' T-state offset of the middle of each output sample:
            ' (2 * tick + 1) * clockTStatesPerSecond / (2 * sampleRate), without floating point.
            Dim fractionalTStateNumerator As Long = ((startSampleTick * 2L) + 1L) * clockTStatesPerSecond
            ' For tick 0 and a 3,500,000 clock the numerator is 3,500,000, so the first midpoint
            ' sits at offset 39 with remainder 60,200.
            Dim fractionalTState As Long = fractionalTStateNumerator \ denominator
            Dim fractionalTStateRemainder As Long = fractionalTStateNumerator Mod denominator

            ' Bresenham accumulators for AY timing so the inner loop has no integer division.
            ' ayCurrentTState = (startSampleTick * clockTStatesPerSecond) \ sampleRate, exactly.
            ' ayTStateStep = clockTStatesPerSecond \ sampleRate; remainder accumulates via Bresenham.
            Dim ayTStateStep As Long = clockTStatesPerSecond \ _sampleRate
            ' ayCurrentTState and ayRemainderAcc track the start of the current sample interval,
            ' floor(tick * clock / rate), as an offset from the origin.
            Dim ayTStateRemainderStep As Long = clockTStatesPerSecond Mod _sampleRate
            Dim ayCurrentTState As Long = 0
            Dim ayRemainderAcc As Long = 0
            ' When AY is off these stay zero and are never read.
            If ayEnabled Then
                Dim ayNumeratorBase As Long = startSampleTick * clockTStatesPerSecond
                ayCurrentTState = ayNumeratorBase \ _sampleRate
                ayRemainderAcc = ayNumeratorBase Mod _sampleRate
            End If
            Dim pendingAyWriteCount As Integer = 0
            Dim pendingAyWriteScratch As List(Of SpectrumULA128K.AyRegisterWrite) = _frameAyWrites
            pendingAyWriteScratch.Clear()

            ' Rendering runs under the lock because it uses the AY synth and the carried-write
            ' queue, which ConfigureAy, Start and Stop also change.
            SyncLock _syncRoot
                ' Carried writes go first because they are older than this frame's writes; the
                ' loop consumes the list strictly in order, so both sources must be in ascending
                ' T-state order.
                While _pendingAyWrites.Count > 0
                    pendingAyWriteScratch.Add(_pendingAyWrites.Dequeue)
                End While

                If ayWrites IsNot Nothing Then
                    For Each ayWrite In ayWrites
                        pendingAyWriteScratch.Add(ayWrite)
                    Next
                End If

                For sampleIndex As Integer = 0 To sampleCount - 1
                    Dim sampleRaw As Double
                    ' Propagate state change.
                    Dim targetTState As Long = audioOriginTState + fractionalTState
                    Dim currentAyTState As Long = 0
                    Dim nextAyTState As Long = 0
                    Dim nextRemainder As Long = 0

                    ' The interval end is the next sample's start under the same floor rule, so
                    ' neighbouring intervals share a boundary and no T-state is counted twice.
                    If ayEnabled Then
                        currentAyTState = ayCurrentTState
                        nextRemainder = ayRemainderAcc + ayTStateRemainderStep
                        nextAyTState = ayCurrentTState + ayTStateStep
                        If nextRemainder >= _sampleRate Then
                            nextAyTState += 1
                            nextRemainder -= _sampleRate
                        End If
                    End If

                    ' Several transitions within one sample collapse to the last one reached;
                    ' transitions after the last rendered sample are not carried to the next
                    ' frame.
                    While transitionIndex < transitionCount AndAlso transitions(transitionIndex).TState <= targetTState
                        transitionState = transitions(transitionIndex).State
                        transitionIndex += 1
                    End While
                    ' Output level for each combination of bits 3 and 4.
                    Select Case transitionState And 24
                        Case 0
                            sampleRaw = -1.0R
                        Case 8
                            sampleRaw = -0.38R
                        Case 16
                            sampleRaw = 0.74R
                        Case Else
                            sampleRaw = 1.0R
                    End Select
                    Dim sampleScaled As Double = sampleRaw * MaxAmplitude

                    If ayEnabled Then
                        ' These bound the sample's interval in absolute T-states, the same scale
                        ' as the T-states in the AY writes.
                        Dim absStart As Long = audioOriginTState + currentAyTState
                        Dim absEnd As Long = audioOriginTState + nextAyTState

                        ' Apply AY register writes that happened before this sample,
                        ' then integrate the full register path across the sample
                        ' interval. Startup can produce many tone toggles inside one
                        ' 44.1 kHz sample; point sampling can straddle or miss a single
                        ' edge and turn a low AY tone into an apparent envelope.
                        While pendingAyWriteCount < pendingAyWriteScratch.Count AndAlso
                              pendingAyWriteScratch(pendingAyWriteCount).TState <= absStart
                            Dim pendingWrite As SpectrumULA128K.AyRegisterWrite = pendingAyWriteScratch(pendingAyWriteCount)
                            pendingAyWriteCount += 1
                            _aySynth.ApplyRegisterWrite(pendingWrite.Register, pendingWrite.Value, pendingWrite.TState)
                        End While

                        Dim segmentStart As Long = absStart
                        Dim areaSum As Double = 0R
                        ' Each segment between writes is weighted by its length, giving a
                        ' time-weighted mean. Example: a 79 T-state span split by a write 30
                        ' T-states in adds first average times 30 plus second average times 49,
                        ' then divides by 79.
                        Dim sampleSpan As Long = absEnd - absStart
                        If sampleSpan > 0 Then
                            While pendingAyWriteCount < pendingAyWriteScratch.Count AndAlso
                                  pendingAyWriteScratch(pendingAyWriteCount).TState < absEnd
                                Dim pendingWrite As SpectrumULA128K.AyRegisterWrite = pendingAyWriteScratch(pendingAyWriteCount)
                                Dim eventTState As Long = pendingWrite.TState
                                ' A write exactly at the segment start adds no area but still
                                ' changes the registers for the rest of the interval.
                                If eventTState > segmentStart Then
                                    areaSum += _aySynth.RenderAverage(segmentStart, eventTState) *
                                               (eventTState - segmentStart)
                                End If
                                _aySynth.ApplyRegisterWrite(pendingWrite.Register, pendingWrite.Value, eventTState)
                                pendingAyWriteCount += 1
                                segmentStart = eventTState
                            End While

                            If segmentStart < absEnd Then
                                areaSum += _aySynth.RenderAverage(segmentStart, absEnd) *
                                           (absEnd - segmentStart)
                            End If

                            sampleScaled += (areaSum / sampleSpan) * AyMixAmplitude
                        End If
                    End If

                    ' Clamping before CShort keeps a loud beeper-plus-AY sum from overflowing the
                    ' conversion.
                    If sampleScaled > Short.MaxValue Then
                        sampleScaled = Short.MaxValue
                    End If
                    If sampleScaled < Short.MinValue Then
                        sampleScaled = Short.MinValue
                    End If

                    outputBuffer(sampleIndex) = CShort(sampleScaled)

                    ' Advance Bresenham position for the next sample.
                    If ayEnabled Then
                        ayCurrentTState = nextAyTState
                        ayRemainderAcc = nextRemainder
                    End If

                    fractionalTState += sampleTickStep
                    fractionalTStateRemainder += sampleTickRemainderStep
                    If fractionalTStateRemainder >= denominator Then
                        fractionalTState += 1
                        fractionalTStateRemainder -= denominator
                    End If
                Next

                ' Writes not yet reached by the rendered samples are requeued for the next frame;
                ' when AY is off, both carried and new writes are discarded here.
                If ayEnabled Then
                    While pendingAyWriteCount < pendingAyWriteScratch.Count
                        _pendingAyWrites.Enqueue(pendingAyWriteScratch(pendingAyWriteCount))
                        pendingAyWriteCount += 1
                    End While
                End If
            End SyncLock

            ' At higher playback speeds each group of playbackSpeed samples is
            ' averaged into one, so the block plays for the same real time.
            Dim audibleSampleCount As Integer = (sampleCount + playbackSpeed - 1) \ playbackSpeed
            ' Example: 882 samples give 441 at speed 2 and 294 at speed 3; 883 samples at speed 2
            ' give 442, the last bin holding a single sample.
            Dim playbackWaveform(audibleSampleCount - 1) As Short

            If playbackSpeed = 1 Then
                Array.Copy(outputBuffer, playbackWaveform, sampleCount)
            Else
                For binIndex As Integer = 0 To audibleSampleCount - 1
                    Dim binStart As Integer = binIndex * playbackSpeed
                    Dim binEnd As Integer = Math.Min(binStart + playbackSpeed, sampleCount)
                    Dim sum As Long = 0
                    Dim count As Integer = binEnd - binStart
                    For k As Integer = binStart To binEnd - 1
                        sum += outputBuffer(k)
                    Next
                    If count > 0 Then
                        ' The / operator yields a Double, and CShort rounds the mean to the
                        ' nearest integer.
                        playbackWaveform(binIndex) = CShort(sum / count)
                    End If
                Next
            End If


            ' The lock was released after rendering. A Stop or Dispose in the meantime discards
            ' this block.
            SyncLock _syncRoot
                If _disposed OrElse Not _started Then
                    Exit Sub
                End If

                ' Discarding the oldest blocks first keeps latency from growing when the player
                ' falls behind.
                While _pendingAudio.Count >= MaxPendingAudioBlocks
                    _pendingAudio.Dequeue()
                End While

                _pendingAudio.Enqueue(playbackWaveform)
            End SyncLock

            PumpPendingAudio()
        End Sub

        ''' <summary>
        ''' If playback was started but the player is no longer playing, or its state cannot be
        ''' read, every buffer is dropped and priming starts over.
        ''' </summary>
        Private Sub PumpPendingAudio()
            Dim startPlayback As Boolean

            SyncLock _syncRoot
                If _disposed OrElse Not _started Then
                    Exit Sub
                End If

                If _playbackPrimed Then
                    Dim playbackPlaying As Boolean
                    Try
                        playbackPlaying = (_wasapiPlayer.PlaybackState = PlaybackState.Playing)
                    Catch
                        playbackPlaying = False
                    End Try

                    If Not playbackPlaying Then
                        _pendingAudio.Clear()
                        _audioProvider.ClearBuffer()
                        _playbackPrimed = False
                    End If
                End If

                ' Playback starts only when PrebufferFrameCount blocks are waiting, so those
                ' blocks enter the provider together before Play.
                If Not _playbackPrimed Then
                    If _pendingAudio.Count < PrebufferFrameCount Then
                        Exit Sub
                    End If

                    _playbackPrimed = True
                    startPlayback = True
                End If

                ' The play path below is identical regardless of speedup. The averaging
                ' already happened in RenderFrame.
                While _pendingAudio.Count > 0
                    Dim audioBlock() As Short = _pendingAudio.Peek
                    Dim byteCount As Integer = audioBlock.Length * 2
                    ' A block that does not fit stays queued for a later call, so AddSamples never
                    ' overflows; an 882-sample block is 1,764 bytes, and six fit in the
                    ' 10,584-byte buffer.
                    If _audioProvider.BufferedBytes + byteCount > _audioProvider.BufferLength Then
                        Exit While
                    End If
                    _pendingAudio.Dequeue()
                    Dim bytes(byteCount - 1) As Byte
                    ' BlockCopy copies the raw bytes of the Short values, which is the 16-bit PCM
                    ' layout the provider was created with.
                    Buffer.BlockCopy(audioBlock, 0, bytes, 0, bytes.Length)
                    _audioProvider.AddSamples(bytes, 0, bytes.Length)
                End While

                If startPlayback AndAlso Not _disposed AndAlso _started Then
                    Try
                        _wasapiPlayer.Play()
                    Catch
                        ' After a failed Play, priming is cleared and the buffers are dropped, so
                        ' a later call retries after prebuffering again.
                        _playbackPrimed = False
                        _pendingAudio.Clear()
                        _audioProvider.ClearBuffer()
                    End Try
                End If
            End SyncLock
        End Sub

        Private Sub ThrowIfDisposed()
            If _disposed Then
                Throw New ObjectDisposedException(NameOf(SpectrumBeeperAudio))
            End If
        End Sub

        ''' <summary>
        ''' Later calls return at once. Afterwards RenderFrame and Start throw, while Stop,
        ''' ConfigureAy and SetPlaybackSpeed return silently.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock _syncRoot
                If _disposed Then
                    Exit Sub
                End If

                _disposed = True
                _started = False
                _audioOriginTState = Long.MinValue
                _pendingAudio.Clear()
                _pendingAyWrites.Clear()
                _playbackPrimed = False
                _audioProvider.ClearBuffer()

                ' Errors from stopping are ignored so that the player is still disposed in the
                ' Finally block.
                Try
                    If _wasapiPlayer.PlaybackState <> PlaybackState.Stopped Then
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
