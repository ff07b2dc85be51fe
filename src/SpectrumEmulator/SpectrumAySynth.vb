' Emulates the tone, noise and envelope generators of an AY sound chip and turns them into a mixed
' level timed by CPU T-states. Reset loads registers and clocks and must run first: until then the
' render methods return 0, and it clears any registers written earlier. Each register write first
' advances the generators to its T-state, so earlier time plays with the old settings. AdvanceTo
' turns elapsed T-states into internal ticks of eight AY clocks, carrying the leftover, and moves
' every generator forward in closed form.
Namespace SpectrumEmulator
Public NotInheritable Class SpectrumAySynth
    Private Const DefaultAyClockHz As Long = 1747200
    Private Const DefaultCpuClockHz As Long = 3494400
    ''' <summary>
    ''' With default clocks an internal tick runs at 1747200 / 8 = 218400 Hz, which is 3494400 \
    ''' 218400 = 16 CPU T-states.
    ''' </summary>
    Private Const InternalDivider As Integer = 8
    Private _cpuClockHz As Long
    Private _ayClockHz As Long
    ''' <summary>
    ''' Noise counts one tick per period unit and envelope two; the noise prescaler further halves
    ''' how often the shift register moves.
    ''' </summary>
    Private Const NoiseTicksPerPeriodUnit As Integer = 1
    Private Const EnvelopeTicksPerPeriodUnit As Integer = 2
    Private Shared ReadOnly VolumeTable As Double() = {
        0.0R, 0.0104676R, 0.0153524R, 0.0216329R,
        0.0314027R, 0.0460572R, 0.0635031R,
        0.1060712R, 0.1318911R, 0.2163294R,
        0.2972784R, 0.3907886R, 0.51291R, 0.6371249R,
        0.8185625R, 1.0R
        }

    Private ReadOnly _registers As Byte()
    Private ReadOnly _toneCounters As Integer()
    Private ReadOnly _toneOutputs As Boolean()
    Private ReadOnly _tonePeriods As Integer()
    Private _noiseCounter As Integer
    Private _noisePeriodTicks As Integer
    Private _noiseLfsr As Integer
    Private _noiseOutput As Boolean
    Private _noisePrescale As Boolean
    Private _envelopeCounter As Integer
    Private _envelopePeriodTicks As Integer
    Private _envelopeVolume As Integer
    Private _envelopeDirection As Integer
    Private _envelopeHolding As Boolean
    Private _envelopeContinue As Boolean
    Private _envelopeAlternate As Boolean
    Private _envelopeHold As Boolean
    ''' <summary>
    ''' T-state up to which the generators have been advanced; Reset sets it to 0, so later T-states
    ''' are measured from the reset.
    ''' </summary>
    Private _lastTState As Long
    Private _initialised As Boolean
    Private _internalTickRemainder As Integer


    Public Sub New()
        _cpuClockHz = DefaultCpuClockHz
        _ayClockHz = DefaultAyClockHz
        _registers = New Byte(15) {}
        _toneCounters = New Integer(2) {}
        _toneOutputs = New Boolean(2) {}
        _tonePeriods = New Integer(2) {}
    End Sub
    Public Sub Reset(registers As Byte(), Optional cpuClockHz As Long = DefaultCpuClockHz, Optional ayClockHz As Long = DefaultAyClockHz)
        _cpuClockHz = If(cpuClockHz > 0, cpuClockHz, DefaultCpuClockHz)
        _ayClockHz = If(ayClockHz > 0, ayClockHz, DefaultAyClockHz)
        Array.Clear(_registers, 0, _registers.Length)
        ' A shorter array fills only its prefix and leaves the rest zero; entries beyond 16 are
        ' ignored.
        If registers IsNot Nothing Then Array.Copy(registers, _registers, Math.Min(registers.Length, _registers.Length))

        For i = 0 To 2
            _toneCounters(i) = 1
            _toneOutputs(i) = True
            _tonePeriods(i) = GetTonePeriod(i)
        Next

        _noisePeriodTicks = GetNoisePeriodTicks()
        _noiseCounter = _noisePeriodTicks
        _noiseLfsr = 1
        _noiseOutput = True
        _noisePrescale = False
        _envelopeCounter = 1
        _envelopePeriodTicks = GetEnvelopePeriodTicks()
        _envelopeHolding = False
        _internalTickRemainder = 0
        _lastTState = 0
        _initialised = True
        RestartEnvelope()
    End Sub
    Public Sub ApplyRegisterWrite(registerNumber As Byte, value As Byte, tState As Long)
        If registerNumber > 13 Then Return
        ' Advancing before the store makes elapsed time use the old settings; a write stamped at
        ' or before _lastTState takes effect without rewinding.
        If _initialised AndAlso tState > _lastTState Then AdvanceTo(tState)
        _registers(registerNumber) = value

        Select Case registerNumber
            ' Coarse tone is cut to 4 bits, noise to 5, amplitude to 5 (bit 4 selects the
            ' envelope), shape to 4; any write to 13, even of the same value, restarts the
            ' envelope.
            Case 1, 3, 5 : _registers(registerNumber) = CByte(value And &HF)
            Case 6 : _registers(registerNumber) = CByte(value And &H1F)
            Case 8, 9, 10 : _registers(registerNumber) = CByte(value And &H1F)
            Case 13 : _registers(registerNumber) = CByte(value And &HF) : RestartEnvelope()
        End Select

        Select Case registerNumber
            Case 0, 1, 2, 3, 4, 5
                ' Registers 0-1 belong to channel 0, 2-3 to 1, 4-5 to 2; the running counter keeps
                ' its old value after a period change.
                Dim ch = registerNumber \ 2
                _tonePeriods(ch) = GetTonePeriod(ch)
            Case 6
                _noisePeriodTicks = GetNoisePeriodTicks()
            Case 11, 12
                _envelopePeriodTicks = GetEnvelopePeriodTicks()
        End Select
    End Sub

    Public Function RenderSample(tState As Long) As Double
        If Not _initialised Then Return 0.0R
        If tState < _lastTState Then Return GetMixedLevel()
        AdvanceTo(tState)
        Return GetMixedLevel()
    End Function
    ''' <summary>
    ''' Time-weighted mean of the mixed level, stepping one internal tick at a time; a start before
    ''' _lastTState is clamped to it.
    ''' </summary>
    Public Function RenderAverage(startTState As Long, endTState As Long) As Double
        If Not _initialised Then Return 0.0R
        If endTState <= startTState Then Return GetMixedLevel()
        If startTState > _lastTState Then
            AdvanceTo(startTState)
        ElseIf startTState < _lastTState Then
            startTState = _lastTState
            If endTState <= startTState Then Return GetMixedLevel()
        End If

        Dim total As Double = 0.0
        Dim remainingTStates As Long = endTState - startTState
        Dim duration As Long = remainingTStates

        Do While remainingTStates > 0
            Dim current = GetMixedLevel()
            ' T-states until the next internal tick, e.g. 16 - 5 = 11 with default clocks and a
            ' carried remainder of 5.
            Dim ticksUntilNextSample = _cpuClockHz \ (_ayClockHz \ InternalDivider) - _internalTickRemainder
            If ticksUntilNextSample <= 0 Then ticksUntilNextSample = 1
            Dim span As Long = Math.Min(remainingTStates, ticksUntilNextSample)

            total += current * span
            remainingTStates -= span

            If remainingTStates > 0 Then
                AdvanceTo(_lastTState + ticksUntilNextSample)
            Else
                AdvanceTo(_lastTState + span - 1)
            End If
        Loop

        Return total / duration
    End Function
    ''' <summary>
    ''' With 16 T-states per tick, remainder 0 and 40 elapsed, this gives 2 ticks and a remainder of
    ''' 8.
    ''' </summary>
    Private Sub AdvanceTo(tState As Long)
        Dim elapsed = tState - _lastTState
        If elapsed <= 0 Then Return


        Dim internalElapsed = _internalTickRemainder + elapsed
        Dim cpuTicksPerInternalTick = _cpuClockHz \ (_ayClockHz \ InternalDivider)

        ' If the CPU clock is below the internal tick rate the ratio is 0 and nothing advances,
        ' _lastTState included.
        If cpuTicksPerInternalTick <= 0 Then Return

        Dim ticks = internalElapsed \ cpuTicksPerInternalTick

        _internalTickRemainder = CInt(internalElapsed Mod cpuTicksPerInternalTick)

        If ticks <= 0 Then
            _lastTState = tState
            Return
        End If

        AdvanceToneChannels(ticks)
        AdvanceNoiseAndEnvelope(ticks)
        _lastTState = tState
    End Sub
    ''' <summary>
    ''' Counter 3, period 5, 10 ticks: 3 reach the first flip, 7 remain, 1 + 7 \ 5 = 2 flips cancel,
    ''' and the counter ends at 5 - 2 = 3, as with flips at ticks 3 and 8.
    ''' </summary>
    Private Sub AdvanceToneChannels(tickCount As Long)

        For ch = 0 To 2
            Dim remainingTicks = tickCount
            Dim counter = _toneCounters(ch)
            Dim period = _tonePeriods(ch)

            If counter <= 1 Then
                _toneOutputs(ch) = Not _toneOutputs(ch)
                counter = period
                remainingTicks -= 1L
            End If

            If remainingTicks > 0 Then
                If remainingTicks < counter Then
                    counter -= CInt(remainingTicks)
                Else
                    remainingTicks -= counter
                    ' Only the parity of the flip count changes the output.
                    If ((1L + (remainingTicks \ period)) And 1L) <> 0L Then _toneOutputs(ch) = Not _toneOutputs(ch)
                    Dim subticks = remainingTicks Mod period

                    counter = If(subticks = 0, period, period - CInt(subticks))
                End If
            End If

            _toneCounters(ch) = counter
        Next

    End Sub
    ''' <summary>
    ''' Noise counts like the tone channels but runs the shift register once per expiry; the
    ''' envelope then recounts from tickCount and stops early once it holds.
    ''' </summary>
    Private Sub AdvanceNoiseAndEnvelope(tickCount As Long)
        Dim remainingTicks = tickCount

        If _noiseCounter <= 1 Then
            AdvanceNoiseOnce()
            _noiseCounter = _noisePeriodTicks
            remainingTicks -= 1L
        End If

        If remainingTicks > 0 Then
            If remainingTicks < _noiseCounter Then
                _noiseCounter -= CInt(remainingTicks)
            Else
                remainingTicks -= _noiseCounter
                Dim noiseToggleCount = 1L + (remainingTicks \ _noisePeriodTicks)

                For stepIndex = 1L To noiseToggleCount
                    AdvanceNoiseOnce()
                Next

                Dim noiseSubTicks = remainingTicks Mod _noisePeriodTicks

                _noiseCounter = If(noiseSubTicks = 0, _noisePeriodTicks, _noisePeriodTicks - CInt(noiseSubTicks))
            End If
        End If

        ' A holding envelope never steps again until RestartEnvelope.
        If _envelopeHolding Then Return
        remainingTicks = tickCount
        If _envelopeCounter <= 1 Then
            StepEnvelope()
            _envelopeCounter = _envelopePeriodTicks
            remainingTicks -= 1L
        End If

        If remainingTicks <= 0 OrElse _envelopeHolding Then Return

        If remainingTicks < _envelopeCounter Then
            _envelopeCounter -= CInt(remainingTicks)
            Return
        End If

        remainingTicks -= _envelopeCounter
        Dim envelopeStepCount = 1L + (remainingTicks \ _envelopePeriodTicks)

        For stepIndex = 1L To envelopeStepCount
            StepEnvelope()
            If _envelopeHolding Then Exit For
        Next

        If _envelopeHolding Then
            _envelopeCounter = _envelopePeriodTicks
        Else
            Dim envelopeSubTicks = remainingTicks Mod _envelopePeriodTicks

            _envelopeCounter = If(envelopeSubTicks = 0, _envelopePeriodTicks, _envelopePeriodTicks - CInt(envelopeSubTicks))
        End If

    End Sub
    ''' <summary>
    ''' Only every second call shifts the register: bits 0 and 3 are XORed into bit 16, and bit 0 is
    ''' the output.
    ''' </summary>
    Private Sub AdvanceNoiseOnce()
        _noisePrescale = Not _noisePrescale

        If Not _noisePrescale Then
            Dim feedback = _noiseLfsr And 1
            Dim tap = (_noiseLfsr >> 3) And 1
            Dim newBit = feedback Xor tap
            _noiseLfsr = (_noiseLfsr >> 1) Or (newBit << 16)
        End If

        _noiseOutput = (_noiseLfsr And 1) <> 0
    End Sub

    Private Function GetTonePeriod(channel As Integer) As Integer
        Dim registerIndex = channel * 2

        ' 12-bit period from the fine byte and the low nibble of the coarse byte; 0 behaves as 1.
        Dim period = _registers(registerIndex) Or ((_registers(registerIndex + 1) And &HF) << 8)

        If period = 0 Then Return 1

        Return period
    End Function

    Private Function GetNoisePeriodTicks() As Integer
        Dim period = _registers(6) And &H1F

        If period = 0 Then period = 1

        Return period * NoiseTicksPerPeriodUnit
    End Function

    Private Function GetEnvelopePeriodTicks() As Integer
        ' 16-bit period, 0 treated as 1, in ticks: register values 0x00 and 0x01 give 256 units,
        ' 512 ticks.
        Dim period = _registers(11) Or (CInt(_registers(12)) << 8)

        If period = 0 Then period = 1

        Return period * EnvelopeTicksPerPeriodUnit
    End Function

    Private Function GetMixedLevel() As Double
        ' With every tone period at 1 and all noise disabled, tone flips are ignored and each
        ' channel gives a steady level relative to VolumeTable(8); three channels at volume 15
        ' give 1.0 - 0.1318911 = 0.868.
        If _tonePeriods(0) = 1 AndAlso _tonePeriods(1) = 1 AndAlso
           _tonePeriods(2) = 1 AndAlso (_registers(7) And &H38) = &H38 Then
            Dim total As Double = 0

            For channel = 0 To 2
                Dim amplitude = _registers(8 + channel)
                Dim volume = amplitude And &HF

                If (amplitude And &H10) <> 0 Then volume = _envelopeVolume

                total += VolumeTable(volume) - VolumeTable(8)
            Next

            Return total / 3.0
        End If

        Dim mixer As Byte = _registers(7)
        Dim totalLevel As Double = 0

        For channel = 0 To 2
            ' Mixer bits are active-low: bits 0-2 enable tone, 3-5 noise; a channel with both
            ' disabled counts as always high.
            Dim toneEnabled = (mixer And (1 << channel)) = 0
            Dim noiseEnabled = (mixer And (1 << (channel + 3))) = 0
            Dim hasOutput = True

            If toneEnabled Then hasOutput = hasOutput AndAlso _toneOutputs(channel)
            If noiseEnabled Then hasOutput = hasOutput AndAlso _noiseOutput

            Dim ampRegister As Byte = _registers(8 + channel)
            Dim volumeIndex = ampRegister And &HF

            If (ampRegister And &H10) <> 0 Then volumeIndex = _envelopeVolume

            Dim amplitude = VolumeTable(volumeIndex)

            ' High adds and low subtracts the amplitude, so the mix lies between -1 and 1.
            If hasOutput Then

                totalLevel += amplitude
            Else
                totalLevel -= amplitude
            End If
        Next

        Return totalLevel / 3.0

    End Function
    ''' <summary>
    ''' Shape bits: 8 continue, 4 attack (start at 0 and rise), 2 alternate, 1 hold; a counter of 1
    ''' makes the first step on the next tick.
    ''' </summary>
    Private Sub RestartEnvelope()
        Dim shape = _registers(13) And &HF

        _envelopeContinue = (shape And &H8) <> 0
        _envelopeAlternate = (shape And &H2) <> 0
        _envelopeHold = (shape And &H1) <> 0

        If (shape And &H4) <> 0 Then
            _envelopeVolume = 0
            _envelopeDirection = 1
        Else
            _envelopeVolume = 15
            _envelopeDirection = -1
        End If

        _envelopeCounter = 1
        _envelopeHolding = False
    End Sub

    ''' <summary>
    ''' At a ramp's end: without continue the level drops to 0 and holds; with hold it stays at the
    ''' far end, or the opposite end if alternate is set; otherwise alternate reverses direction and
    ''' the ramp restarts, so shape 0x0E rises 0 to 15 then falls.
    ''' </summary>
    Private Sub StepEnvelope()
        Dim nextValue = _envelopeVolume + _envelopeDirection

        If nextValue >= 0 AndAlso nextValue <= 15 Then
            _envelopeVolume = nextValue

            Return
        End If

        If Not _envelopeContinue Then
            _envelopeVolume = 0
            _envelopeHolding = True

            Return
        End If

        If _envelopeHold Then
            If _envelopeAlternate Then
                _envelopeVolume = If(_envelopeDirection > 0, 0, 15)
            Else
                _envelopeVolume = If(_envelopeDirection > 0, 15, 0)
            End If

            _envelopeHolding = True

            Return
        End If

        If _envelopeAlternate Then _envelopeDirection = -_envelopeDirection
        _envelopeVolume = If(_envelopeDirection > 0, 0, 15)

    End Sub

End Class
End Namespace
