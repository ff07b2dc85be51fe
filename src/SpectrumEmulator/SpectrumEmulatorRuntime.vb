Imports System.Threading

Namespace SpectrumEmulator

    ''' <summary>
    ''' Manages the emulation thread, wall-clock timing, keyboard input, and frame events.
    '''
    ''' Timing model:
    '''   A dedicated high-priority thread calls RunFrame() continuously. When the emulator
    '''   runs ahead of wall-clock time (normal operation), the thread sleeps so that the
    '''   frame rate matches the hardware. When the emulator falls more than
    '''   MaxCatchUpFrames behind, the time anchor is reset to avoid a spiral of death.
    ''' </summary>
    Public Class SpectrumEmulatorRuntime
        Implements IDisposable

        ' -----------------------------------------------------------------------
        ' Constants
        ' -----------------------------------------------------------------------
        ' Maximum number of frames the clock may fall behind before it is re-anchored.
        ' Prevents catch-up storms after a stall (e.g. window drag).
        Private Const MaxCatchUpFrames As Long = 4

        ' -----------------------------------------------------------------------
        ' Private fields
        ' -----------------------------------------------------------------------
        Private ReadOnly _machine As SpectrumMachine
        Private ReadOnly _syncContext As SynchronizationContext   ' captured UI thread context
        Private ReadOnly _wakeEvent As New AutoResetEvent(False)  ' wakes the thread early
        Private ReadOnly _stateLock As New Object                  ' guards _running, _flashFrame
        Private ReadOnly _beeperAudio As SpectrumBeeperAudio
        Private ReadOnly _beeperTransitions As New List(Of SpectrumBeeperAudio.SpectrumBeeperTransition)()

        Private _workerThread As Thread
        Private _running As Boolean
        Private _disposed As Boolean
        Private _flashFrame As Integer     ' incremented every frame, used to detect FlashPhase
        Private _speedMultiplier As Integer = 1
        Private _speedChangeVersion As Integer
        Private _turboLoadingEnabled As Boolean
        ' True when the audio stream is running at 1× normal speed.  False at any
        ' accelerated multiplier.  Used to decide when to Stop/Start the audio stream.
        Private _audioSpeedNormal As Boolean = True

        ' -----------------------------------------------------------------------
        ' Events  (always raised on the UI thread)
        ' -----------------------------------------------------------------------
        ''' <summary>Raised after each successfully completed frame, on the UI thread.</summary>
        Public Event FrameCompleted As EventHandler

        ''' <summary>Raised if an unhandled exception occurs in RunOneFrameInternal(), on the UI thread.
        ''' The thread stops running before this event fires.</summary>
        Public Event RuntimeError As EventHandler(Of Exception)

        ' -----------------------------------------------------------------------
        ' Constructor
        ' -----------------------------------------------------------------------
        ''' <param name="machine">Fully initialised machine to drive.</param>
        Public Sub New(machine As SpectrumMachine)
            If machine Is Nothing Then Throw New ArgumentNullException("machine")
            _machine = machine
            ' Capture the UI SynchronizationContext so we can post events back to it.
            ' Will be Nothing if constructed from a background thread.
            _syncContext = SynchronizationContext.Current
            _beeperAudio = New SpectrumBeeperAudio()
            AddHandler _machine.BeeperOutputChanged, AddressOf OnBeeperOutputChanged
        End Sub

        ''' <summary>The emulated machine instance.</summary>
        Public ReadOnly Property Machine As SpectrumMachine
            Get
                Return _machine
            End Get
        End Property

        ''' <summary>
        ''' Adds without a lock. The list is cleared before RunFrame and read after it in
        ''' RunOneFrameInternal.
        ''' </summary>
        Private Sub OnBeeperOutputChanged(tState As Long, outputState As Byte)
            ' Records the beeper transition for the current frame.
            _beeperTransitions.Add(New SpectrumBeeperAudio.SpectrumBeeperTransition(tState, outputState))
        End Sub

        ' -----------------------------------------------------------------------
        ' Observable state
        ' -----------------------------------------------------------------------
        Public ReadOnly Property IsRunning As Boolean
            Get
                SyncLock _stateLock : Return _running : End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' True during the FLASH-on half of the flash cycle.
        ''' Toggles every 16 emulated frames.
        ''' </summary>
        Public ReadOnly Property FlashPhase As Boolean
            Get
                SyncLock _stateLock : Return _flashFrame >= 16 : End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Emulation speed multiplier: 1 = normal (1×), 2 = 2×, 4 = 4×, 8 = 8×, 16 = 16×, 32 = 32×.
        ''' Volatile — safe to set from the UI thread while the worker thread reads it.
        ''' </summary>
        Public Property SpeedMultiplier As Integer
            Get
                Return Volatile.Read(_speedMultiplier)
            End Get
            Set(value As Integer)
                ' The value is validated before the exchange, so an unsupported multiplier is
                ' never stored.
                Dim transitions As Integer() = {1, 2, 4, 8, 16, 32}
                If Array.IndexOf(transitions, value) < 0 Then
                    Throw New ArgumentOutOfRangeException("value", value, "Speed multiplier must be 1, 2, 4, 8, 16 or 32.")
                End If
                ' Start/stop the beeper NAudio stream when the multiplier changes.
                If Interlocked.Exchange(_speedMultiplier, value) = value Then
                    Exit Property
                End If
                If value = 1 Then
                    If IsRunning AndAlso Not (Volatile.Read(_turboLoadingEnabled) AndAlso _machine.Tape.IsTzx AndAlso _machine.Tape.IsPlaying) Then
                        _beeperAudio.Start()
                    End If
                Else
                    _beeperAudio.Stop()
                End If
                ' The version bump makes the worker re-anchor its clock instead of bursting frames
                ' to cover time that elapsed at the old speed.
                Interlocked.Increment(_speedChangeVersion)
                ' Wake the emulation thread immediately so it starts running at
                ' the new speed on the next loop iteration, even if it's mid-sleep.
                _wakeEvent.[Set]()
            End Set
        End Property

        ''' <summary>Real-time beeper audio engine.</summary>
        Public ReadOnly Property BeeperAudio As SpectrumBeeperAudio
            Get
                Return _beeperAudio
            End Get
        End Property

        ''' <summary>Proxies TapeAudioEnabled to the machine's SpectrumTape.</summary>
        Public Property TapeAudioEnabled As Boolean
            Get
                Return _machine.Tape.TapeAudioEnabled
            End Get
            Set(value As Boolean)
                _machine.Tape.TapeAudioEnabled = value
            End Set
        End Property

        Public Property TurboLoadingEnabled As Boolean
            Get
                Return _turboLoadingEnabled
            End Get
            Set(value As Boolean)
                Dim oldValue As Boolean = _turboLoadingEnabled
                _turboLoadingEnabled = value
                ' The version is bumped only on an actual change, to avoid needless clock
                ' re-anchors.
                If oldValue <> value Then
                    Interlocked.Increment(_speedChangeVersion)
                    _wakeEvent.[Set]()
                End If
            End Set
        End Property

        ''' <summary>Proxies AyEnabled to the machine.</summary>
        Public Property AyEnabled As Boolean
            Get
                Return _machine.AyEnabled
            End Get
            Set(value As Boolean)
                _machine.AyEnabled = value
            End Set
        End Property

        ' -----------------------------------------------------------------------
        ' Run control
        ' -----------------------------------------------------------------------
        ''' <summary>
        ''' Starts the emulation thread if it is not already running.
        ''' Safe to call repeatedly; subsequent calls while already running are ignored.
        ''' </summary>
        Public Sub Start()
            ThrowIfDisposed()
            SyncLock _stateLock
                If _running Then Return
                _running = True
            End SyncLock

            ' Start audio BEFORE the worker thread launches
            ' so the thread's audio management doesn't race with this initial start.
            Try
                _beeperAudio.ConfigureAy(_machine.AyEnabled, _machine.ULA128K.GetAyRegistersCopy(), _machine.CPU.TotalTStates)
                _beeperAudio.Start()
                _audioSpeedNormal = True
            Catch ex As Exception
                ' Rolling back _running leaves IsRunning false, so a later Start can retry from
                ' scratch.
                SyncLock _stateLock : _running = False : End SyncLock
                Throw   ' surface to caller
            End Try

            SyncLock _stateLock
                ' If an earlier worker is still alive, for example because Pause's join timed out,
                ' no second thread is started.
                If _workerThread Is Nothing OrElse Not _workerThread.IsAlive Then
                    _workerThread = New Thread(AddressOf EmulationThreadMain)
                    _workerThread.IsBackground = True
                    _workerThread.Name = "Spectrum Emulator"
                    _workerThread.Priority = ThreadPriority.AboveNormal
                    _workerThread.Start()
                End If
            End SyncLock
            ' Wakes a worker that is still sleeping in WaitOne so it picks up the new state
            ' immediately.
            _wakeEvent.[Set]()
        End Sub

        ''' <summary>
        ''' Signals the emulation thread to stop and waits up to 1 second for it to exit.
        ''' Safe to call when already paused.
        ''' </summary>
        Public Sub Pause()
            ThrowIfDisposed()
            Dim workerThread As Thread = Nothing
            SyncLock _stateLock
                _running = False
                workerThread = _workerThread
            End SyncLock
            ' Stop the NAudio output stream.
            _beeperAudio.Stop()
            ' Without this signal, a worker mid-sleep would notice _running = False only after its
            ' wait expires.
            _wakeEvent.[Set]()
            If workerThread IsNot Nothing AndAlso workerThread.IsAlive Then
                ' Joining the current thread would block for the whole timeout waiting on itself.
                If Not Thread.CurrentThread Is workerThread Then
                    ' Join returns after 1 second even if a frame is still running, so the worker
                    ' may outlive Pause.
                    workerThread.Join(1000)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Pauses the emulation, resets the machine, resets the flash counter, and resumes
        ''' if the runtime was running before the call.
        ''' </summary>
        Public Sub Reset()
            ThrowIfDisposed()
            ' This must be read before Pause, because Pause clears _running.
            Dim wasRunning As Boolean = IsRunning
            Pause()
            _machine.Reset()
            ' Resetting the counter restarts the flash cycle in its off half.
            SyncLock _stateLock : _flashFrame = 0 : End SyncLock
            If wasRunning Then Start()
        End Sub

        ' -----------------------------------------------------------------------
        ' Emulation thread
        ' -----------------------------------------------------------------------
        '
        ' Timing algorithm:
        '   - A Stopwatch provides sub-millisecond wall-clock timestamps.
        '   - Each loop iteration compares the current timestamp with the time at
        '     which the next frame is due. Once it is due, the current multiplier's
        '     number of frames is run and the due time advances by one frame period.
        '   - If the clock is more than MaxCatchUpFrames frame periods behind, it is
        '     re-anchored to now rather than generating a burst of catch-up frames.
        '   - When no frame is ready yet, the thread waits for the remaining
        '     milliseconds. If less than 1.5 ms remain, Thread.Yield()
        '     is called instead to relinquish the time slice without blocking.

        Private Sub EmulationThreadMain()
            ' Stopwatch ticks per frame at normal speed (1×). At higher multipliers we loop
            ' multiple frames per nominal frame period (no wall-clock sleep between them).
            ' Machine Type 0 = ZX Spectrum 48K (3.5 MHz), Type 1 = 128K (3.546900 MHz).
            Dim masterHz As Double = If(_machine.Model = SpectrumModel.Spectrum48K, 3500000.0, 3546900.0)
            ' Stopwatch ticks per emulated frame. For example, with a Stopwatch.Frequency of
            ' 10,000,000 and a 70,000 T-state frame at 3.5 MHz, this is 10,000,000 × 70,000 /
            ' 3,500,000 = 200,000 ticks, or 20 ms.
            Dim frameTicks As Double = Stopwatch.Frequency * CDbl(_machine.FrameTStates) / masterHz
            Dim nextFrameTime As Double = Stopwatch.GetTimestamp()

            ' Version and multiplier are captured at entry so that later changes can be
            ' detected and the clock re-anchored.
            Dim localSpeedVersion As Integer = Volatile.Read(_speedChangeVersion)
            Dim localMultiplier As Integer = Volatile.Read(_speedMultiplier)

            Do
                If Not IsRunning Then Exit Do

                ' If the UI thread changed speed, re-anchor the clock so we don't fire
                ' a burst of frames covering the time that elapsed at the old speed.
                Dim speedVersion As Integer = Volatile.Read(_speedChangeVersion)
                If speedVersion <> localSpeedVersion Then
                    localSpeedVersion = speedVersion
                    nextFrameTime = Stopwatch.GetTimestamp()
                End If

                Dim multiplier As Integer = Volatile.Read(_speedMultiplier)
                Dim turboLoading As Boolean =
                    Volatile.Read(_turboLoadingEnabled) AndAlso
                    _machine.Tape.IsTzx AndAlso
                    _machine.Tape.IsPlaying
                ' Turbo loading overrides the user multiplier only while a TZX tape is actually
                ' playing. It drops back to the user multiplier as soon as the tape stops.
                Dim effectiveMultiplier As Integer = If(turboLoading, 32, multiplier)
                ' The turbo switch changes the effective multiplier without bumping the speed
                ' version, so this comparison is what re-anchors the clock when turbo loading
                ' starts or ends.
                If effectiveMultiplier <> localMultiplier Then
                    localMultiplier = effectiveMultiplier
                    nextFrameTime = Stopwatch.GetTimestamp()
                End If

                ' When speed >1× or turbo loading is active, disable audio; restore it
                ' once the effective multiplier is back to 1.
                Dim isNormalSpeed As Boolean = (effectiveMultiplier = 1)
                ' _audioSpeedNormal is the worker's record of whether it last started or stopped
                ' the stream. Audio is toggled only on a transition, not on every loop iteration.
                If isNormalSpeed <> _audioSpeedNormal Then
                    _audioSpeedNormal = isNormalSpeed
                    If isNormalSpeed Then
                        ' Audio is re-seeded with the current AY register copy and T-state count
                        ' before restarting, so sound-chip playback resumes from the machine's
                        ' present state rather than a stale one.
                        _beeperAudio.ConfigureAy(_machine.AyEnabled, _machine.ULA128K.GetAyRegistersCopy(), _machine.CPU.TotalTStates)
                        _beeperAudio.Start()
                    Else
                        _beeperAudio.Stop()
                    End If
                End If

                Dim now As Double = Stopwatch.GetTimestamp()
                Dim diff As Double = nextFrameTime - now

                If diff > 0 Then
                    ' We are ahead of schedule — sleep off the remaining time.
                    If diff > Stopwatch.Frequency * 0.0015 Then
                        ' More than 1.5 ms remain: use WaitOne so _wakeEvent can cut
                        ' through the sleep when the user changes speed.
                        Dim sleepMs As Integer = CInt(Math.Floor(diff / Stopwatch.Frequency * 1000.0))
                        If sleepMs < 1 Then sleepMs = 1
                        _wakeEvent.WaitOne(sleepMs)
                    Else
                        ' Less than 1.5 ms remain: yield the time slice so the OS
                        ' can schedule other threads without delaying our next frame.
                        Thread.Yield()
                    End If
                Else
                    ' Run effectiveMultiplier frames per frame period; only the last
                    ' one raises FrameCompleted.
                    For frameIndex As Integer = 1 To effectiveMultiplier
                        ' Only the last frame of a batch posts FrameCompleted. The UI therefore
                        ' receives one post per period rather than one per emulated frame.
                        Dim raiseFrame As Boolean = (frameIndex = effectiveMultiplier)
                        RunOneFrameInternal(raiseFrame)
                        ' Pause, Dispose or a frame error clears _running, and the rest of the
                        ' batch is abandoned.
                        If Not IsRunning Then Exit For

                        ' At an accelerated speed the tape may finish loading mid-batch.
                        ' Break immediately so no further frames run under the accelerated
                        ' speed, and wake the loop so the speed version
                        ' branch fires on the very next iteration.
                        If turboLoading AndAlso
                           Not _machine.Tape.IsPlaying Then
                            ' Bumping the version forces the re-anchor branch on the next
                            ' iteration, so the first 1× frame is timed from now.
                            Interlocked.Increment(_speedChangeVersion)
                            _wakeEvent.[Set]()
                            ' If the loop is already at 1× the version branch will never
                            ' fire, so manually restart the audio here.
                            If Volatile.Read(_speedMultiplier) = 1 AndAlso Not _audioSpeedNormal Then
                                _audioSpeedNormal = True
                                _beeperAudio.ConfigureAy(_machine.AyEnabled, _machine.ULA128K.GetAyRegistersCopy(), _machine.CPU.TotalTStates)
                                _beeperAudio.Start()
                            End If
                            Exit For
                        End If
                    Next
                    ' The due time advances by only one period however many frames the batch ran.
                    ' At 4× with a 20 ms period, four frames run every 20 ms.
                    nextFrameTime += frameTicks

                    ' If we are more than 4 frames behind, re-anchor the clock to now
                    ' rather than generating a runaway burst of catch-up frames.
                    Dim after As Double = Stopwatch.GetTimestamp()
                    ' Re-anchors only when more than MaxCatchUpFrames periods late. With
                    ' 200,000-tick frames, that means more than 800,000 ticks (80 ms) behind;
                    ' smaller lags are caught up frame by frame.
                    If after - nextFrameTime > frameTicks * MaxCatchUpFrames Then
                        nextFrameTime = after
                    End If
                End If
            Loop While IsRunning
        End Sub

        ' Runs one frame synchronously on the emulation thread.
        ' Any unhandled exception is caught and forwarded to the RuntimeError event.
        Private Sub RunOneFrameInternal(raiseFrameCompleted As Boolean)
            Try
                ' --- Beeper + tape snapshot before the frame ------------------------
                Dim tStatesBeforeFrame As Long = _machine.CPU.TotalTStates
                Dim initialBeeperState As Byte = _machine.ULA.BeeperOutputState
                Dim wasPlayingBefore As Boolean = _machine.Tape.IsPlaying
                Dim initialTapeSignalState As Boolean = _machine.Tape.TapeGetAudioState()
                ' Clear the per-frame beeper transition buffer before running.
                _beeperTransitions.Clear()

                _machine.RunFrame()

                ' --- Beeper + tape render after frame -------------------------------
                Dim tStatesAfterFrame As Long = _machine.CPU.TotalTStates
                ' Tape transitions and AY writes are drained every frame, even when nothing is
                ' rendered, so they never accumulate across accelerated frames.
                Dim tapeTransitions As SpectrumTapeAudioTransition() = _machine.Tape.TapeGetAudioTransitionsAndClear()
                Dim ayWrites As SpectrumULA128K.AyRegisterWrite() = _machine.ULA128K.GetAyRegisterWritesAndClear()
                Dim preTapeBeeperState As Byte = initialBeeperState
                Dim tapeBeeperTransitions As SpectrumBeeperAudio.SpectrumBeeperTransition()
                ' While tape audio is enabled and the tape is active, the tape signal replaces the
                ' beeper transitions for this frame instead of being mixed with them. Tape high
                ' maps to &H10 and low to &H00.
                If _machine.Tape.TapeAudioEnabled AndAlso (wasPlayingBefore OrElse tapeTransitions.Length > 0) Then
                    preTapeBeeperState = If(initialTapeSignalState, CByte(&H10), CByte(&H0))
                    Dim trs As New List(Of SpectrumBeeperAudio.SpectrumBeeperTransition)()
                    For Each tr As SpectrumTapeAudioTransition In tapeTransitions
                        trs.Add(New SpectrumBeeperAudio.SpectrumBeeperTransition(tr.TState, If(tr.State, CByte(&H10), CByte(&H0))))
                    Next
                    tapeBeeperTransitions = trs.ToArray()
                Else
                    tapeBeeperTransitions = _beeperTransitions.ToArray()
                End If
                ' This must match the clock rates used for frameTicks in EmulationThreadMain.
                Dim masterClockHz As Long = If(_machine.Model = SpectrumModel.Spectrum48K, 3500000L, 3546900L)
                ' Frames run at an accelerated user multiplier are emulated but not rendered, and
                ' their audio data is discarded.
                If Volatile.Read(_speedMultiplier) = 1 Then
                    _beeperAudio.RenderFrame(tStatesBeforeFrame, tStatesAfterFrame, preTapeBeeperState, tapeBeeperTransitions, ayWrites, _machine.AyEnabled, masterClockHz, 1)
                End If

                ' Update frame counter under lock, then toggle FlashPhase by wrapping at 32.
                SyncLock _stateLock
                    ' The counter cycles through 0..31. FlashPhase is false for 0..15 and true for
                    ' 16..31, giving 16 frames off and 16 on.
                    _flashFrame += 1
                    If _flashFrame >= 32 Then _flashFrame = 0  ' wrap before overflow
                End SyncLock

                If raiseFrameCompleted Then
                    RaiseOnContext(Sub()
                                       RaiseEvent FrameCompleted(Me, EventArgs.Empty)
                                   End Sub)
                End If
            Catch ex As Exception
                ' Clearing _running makes the emulation loop exit after this frame. The error is
                ' delivered afterwards through the UI context.
                SyncLock _stateLock : _running = False : End SyncLock
                ' Stop the audio output stream so it doesn't loop the last DAC level
                ' indefinitely while the emulator is down.
                Try : _beeperAudio.Stop() : Catch : End Try
                RaiseOnContext(Sub() RaiseEvent RuntimeError(Me, ex))
            End Try
        End Sub

        ' -----------------------------------------------------------------------
        ' Context dispatch
        ' -----------------------------------------------------------------------
        ' Posts the given action to the UI thread using the SynchronizationContext
        ' captured at construction. If the context is the same as the current thread
        ' (or no context was captured) the action runs immediately rather than
        ' posting back to the thread we are already on.
        Private Sub RaiseOnContext(action As Action)
            ' When no context was captured, handlers run directly on the emulation thread.
            If _syncContext Is Nothing OrElse SynchronizationContext.Current Is _syncContext Then
                action()
            Else
                _syncContext.Post(Sub(state)
                                      ' Posts that arrive after Dispose are dropped, so handlers
                                      ' never see a disposed runtime.
                                      If Not _disposed Then
                                          action()
                                      End If
                                  End Sub, Nothing)
            End If
        End Sub

        ' -----------------------------------------------------------------------
        ' Keyboard
        ' -----------------------------------------------------------------------
        ' Forwards keyboard input to the machine's ULA.
        Public Sub KeyDown(row As Integer, column As Integer)
            ThrowIfDisposed()
            _machine.ULA.KeyDown(row, column)
        End Sub

        Public Sub KeyUp(row As Integer, column As Integer)
            ThrowIfDisposed()
            _machine.ULA.KeyUp(row, column)
        End Sub

        Public Sub ReleaseAllKeys()
            ThrowIfDisposed()
            _machine.ULA.ReleaseAllKeys()
        End Sub

        ' Forwards the SamRam NMI request (F5) to the machine.
        Public Function RequestSamRamNMI() As Boolean
            ThrowIfDisposed()
            Return _machine.RequestSamRamNMI()
        End Function

        ' -----------------------------------------------------------------------
        ' Dispose
        ' -----------------------------------------------------------------------
        ' Stops the thread, joins it, and releases the wake event. After Dispose,
        ' the run-control and keyboard methods throw ObjectDisposedException.
        Private Sub ThrowIfDisposed()
            If _disposed Then Throw New ObjectDisposedException("SpectrumEmulatorRuntime")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not _disposed Then
                Dim workerThread As Thread = Nothing
                SyncLock _stateLock
                    ' This second check under the lock makes concurrent or repeated Dispose calls
                    ' a no-op.
                    If _disposed Then Return
                    _running = False
                    workerThread = _workerThread
                    _disposed = True
                End SyncLock
                ' Stop audio outside the lock — NAudio teardown may briefly block.
                Try : _beeperAudio.Stop() : Catch : End Try
                _wakeEvent.[Set]()
                ' Never join the current thread — avoids deadlock if we somehow get
                ' here from within the emulation thread itself.
                If workerThread IsNot Nothing AndAlso Not Thread.CurrentThread Is workerThread Then
                    ' Unlike Pause, this Join has no timeout. It waits for the current frame to
                    ' finish before the audio and the event are disposed.
                    workerThread.Join()
                End If
                ' Detaching the handler stops the machine from calling into this runtime once it
                ' is disposed.
                RemoveHandler _machine.BeeperOutputChanged, AddressOf OnBeeperOutputChanged
                _beeperAudio.Dispose()
                ' The wake event is disposed only after the worker has exited, because the worker
                ' waits on it.
                _wakeEvent.Dispose()
            End If
        End Sub

    End Class

End Namespace
