' Models an AY sound chip's three tone channels, shared noise generator and envelope, all driven
' by CPU T-state timestamps. Reset loads the registers and arms every counter. ApplyRegisterWrite
' first runs the chip up to the write's T-state, so earlier output keeps the old settings, then
' stores the masked value and refreshes the cached periods. RenderSample and RenderAverage advance
' the same clock and read the mixed level; an earlier T-state never rewinds it. Every 16 T-states
' make one internal tick, and the leftover T-states carry over between calls.
Namespace SpectrumEmulator
Public NotInheritable Class SpectrumAySynth

    Private Const AyClockHz As Long = 1773450L
    Private Const CpuClockHz As Long = 3546900L
    Private Const InternalDivider As Integer = 8
    Private Const NoiseTicksPerPeriodUnit As Integer = 1
    Private Const EnvelopeTicksPerPeriodUnit As Integer = 2

    ''' <summary>
    ''' Maps a 4-bit volume or the envelope level (0–15) to an amplitude from 0 to 1 in non-linear
    ''' steps.
    ''' </summary>
    Private Shared ReadOnly VolumeTable As Double() = {
        0.0000000R,
        0.0104676R,
        0.0153524R,
        0.0216329R,
        0.0314027R,
        0.0460572R,
        0.0635031R,
        0.1060712R,
        0.1318911R,
        0.2163294R,
        0.2972784R,
        0.3907886R,
        0.5129100R,
        0.6371249R,
        0.8185625R,
        1.0000000R}

    ''' <summary>
    ''' Indexed by register number. ApplyRegisterWrite stores only registers 0–13, masked, while
    ''' Reset may copy up to 16 raw bytes.
    ''' </summary>
    Private ReadOnly _registers As Byte()
    ''' <summary>
    ''' Per channel, the internal ticks left before the tone output toggles; a value of 1 or less
    ''' toggles on the next tick.
    ''' </summary>
    Private ReadOnly _toneCounters As Integer()
    Private ReadOnly _toneOutputs As Boolean()
    ''' <summary>
    ''' Cached 12-bit tone periods, never 0, recomputed whenever registers 0–5 change.
    ''' </summary>
    Private ReadOnly _tonePeriods As Integer()

    Private _noiseCounter As Integer
    Private _noisePeriodTicks As Integer
    Private _noiseLfsr As Integer
    Private _noiseOutput As Boolean
    ''' <summary>
    ''' Flips on every noise update, and the shift register moves only when it flips back to False,
    ''' so noise changes every second noise period.
    ''' </summary>
    Private _noisePrescale As Boolean

    Private _envelopeCounter As Integer
    Private _envelopePeriodTicks As Integer
    Private _envelopeVolume As Integer
    Private _envelopeDirection As Integer
    Private _envelopeHolding As Boolean
    Private _envelopeContinue As Boolean
    Private _envelopeAlternate As Boolean
    Private _envelopeHold As Boolean

    Private _lastTState As Long
    Private _initialised As Boolean
    ''' <summary>
    ''' T-states that do not yet make a whole internal tick, always in the range 0–15.
    ''' </summary>
    Private _internalTickRemainder As Integer

    Public Sub New()
        _registers = New Byte(15) {}
        _toneCounters = New Integer(2) {}
        _toneOutputs = New Boolean(2) {}
        _tonePeriods = New Integer(2) {}
    End Sub

    ''' <summary>
    ''' Tone counters start at 1, so each tone toggles on the first tick. _lastTState is reset to 0,
    ''' so later tState arguments count from this call.
    ''' </summary>
    Public Sub Reset(ByVal registers As Byte())
        Array.Clear(_registers, 0, _registers.Length)
        If registers IsNot Nothing Then
            Array.Copy(registers, _registers, Math.Min(registers.Length, _registers.Length))
        End If

        For ChannelIndex As Integer = 0 To 2
            _toneCounters(ChannelIndex) = 1
            _toneOutputs(ChannelIndex) = True
            _tonePeriods(ChannelIndex) = GetTonePeriod(ChannelIndex)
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
        _lastTState = 0L
        _initialised = True
        ' Must run last, because it reads the shape from the freshly copied register 13.
        RestartEnvelope()
    End Sub

    Public Sub ApplyRegisterWrite(ByVal registerNumber As Byte, ByVal value As Byte, ByVal tState As Long)
        ' Register numbers above 13 are dropped without advancing the clock.
        If registerNumber > &HD Then Exit Sub

        ' Before Reset no time passes, and a write at or before _lastTState takes effect at once.
        If _initialised AndAlso tState > _lastTState Then
            AdvanceTo(tState)
        End If

        _registers(registerNumber) = value

        ' Coarse tone keeps 4 bits, noise 5, the volumes 5 (bit 4 selects the envelope) and the
        ' shape 4. Every write to register 13 restarts the envelope, even when it repeats the same
        ' value.
        Select Case registerNumber
            Case 1, 3, 5
                _registers(registerNumber) = value And &HF
            Case 6
                _registers(registerNumber) = value And &H1F
            Case 8, 9, 10
                _registers(registerNumber) = value And &H1F
            Case 13
                _registers(registerNumber) = value And &HF
                RestartEnvelope()
        End Select

        Select Case registerNumber
            Case 0, 1, 2, 3, 4, 5
                ' Registers 0/1 belong to channel 0, 2/3 to channel 1 and 4/5 to channel 2.
                Dim ChannelIndex As Integer = registerNumber \ 2
                _tonePeriods(ChannelIndex) = GetTonePeriod(ChannelIndex)
            Case 6
                _noisePeriodTicks = GetNoisePeriodTicks()
            Case 11, 12
                _envelopePeriodTicks = GetEnvelopePeriodTicks()
        End Select
    End Sub

    Public Function RenderSample(ByVal tState As Long) As Double
        If Not _initialised Then Return 0.0R
        ' An earlier T-state cannot rewind the chip, so the level is returned unchanged.
        If tState < _lastTState Then Return GetMixedLevel()

        AdvanceTo(tState)
        Return GetMixedLevel()
    End Function

    ''' <summary>
    ''' Returns the level weighted by how many T-states each level lasts. Example: with no leftover
    ''' and a call over 100–120, the level is sampled for 16 T-states, one tick is run at 116, and
    ''' the new level covers the last 4, giving (16·L1 + 4·L2) / 20.
    ''' </summary>
    Public Function RenderAverage(ByVal startTState As Long, ByVal endTState As Long) As Double
        If Not _initialised Then Return 0.0R
        If endTState <= startTState Then Return GetMixedLevel()

        If startTState > _lastTState Then
            AdvanceTo(startTState)
        ElseIf startTState < _lastTState Then
            startTState = _lastTState
            If endTState <= startTState Then Return GetMixedLevel()
        End If

        Dim WeightedSum As Double = 0.0R
        Dim RemainingStates As Long = endTState - startTState

        While RemainingStates > 0L
            Dim CurrentLevel As Double = GetMixedLevel()
            ' The level changes only on an internal tick, which comes after 16 minus the leftover
            ' T-states.
            Dim AyTicksUntilTStateChange As Long = 16 - _internalTickRemainder
            If AyTicksUntilTStateChange <= 0L Then AyTicksUntilTStateChange = 1L
            Dim AcceptedStates As Long = Math.Min(RemainingStates, AyTicksUntilTStateChange)
            WeightedSum += CurrentLevel * AcceptedStates
            RemainingStates -= AcceptedStates

            If RemainingStates > 0L Then
                AdvanceTo(_lastTState + AyTicksUntilTStateChange)
            Else
                ' The last chunk moves the clock one T-state less than it counted, leaving
                ' _lastTState at endTState - 1.
                AdvanceTo(_lastTState + AcceptedStates - 1L)
            End If
        End While

        Return WeightedSum / (endTState - startTState)
    End Function

    Private Sub AdvanceTo(ByVal tState As Long)
        Dim CpuTicks As Long = tState - _lastTState
        If CpuTicks <= 0L Then Exit Sub

        ' Example: leftover 10 plus 20 T-states makes 30, which gives 1 tick with 14 left over.
        Dim AyTickTotal As Long = _internalTickRemainder + CpuTicks
        Dim TicksDivider As Long = 16
        If TicksDivider <= 0L Then Exit Sub
        Dim AyTickCount As Long = AyTickTotal \ TicksDivider
        _internalTickRemainder = CInt(AyTickTotal Mod TicksDivider)

        If AyTickCount > 0L Then
            AdvanceToneChannels(AyTickCount)
            AdvanceNoiseAndEnvelope(AyTickCount)
        End If

        _lastTState = tState
    End Sub

    ''' <summary>
    ''' Works out many ticks in closed form instead of looping once per tick.
    ''' </summary>
    Private Sub AdvanceToneChannels(ByVal tickCount As Long)
        For ChannelIndex As Integer = 0 To 2
            Dim RemainingTicks As Long = tickCount
            Dim Counter As Integer = _toneCounters(ChannelIndex)
            Dim Period As Integer = _tonePeriods(ChannelIndex)

            If Counter <= 1 Then
                _toneOutputs(ChannelIndex) = Not _toneOutputs(ChannelIndex)
                Counter = Period
                RemainingTicks -= 1L
            End If

            If RemainingTicks > 0L Then
                If RemainingTicks < Counter Then
                    Counter -= CInt(RemainingTicks)
                Else
                    RemainingTicks -= Counter
                    ' Example: period 5, counter 3 and 12 ticks. The first toggle uses 3 ticks and
                    ' leaves 9, so 1 + 9\5 = 2 toggles (even, no flip), and 9 mod 5 = 4 sets the
                    ' counter to 1.
                    Dim OutputToggleCount As Long = 1L + (RemainingTicks \ Period)
                    If (OutputToggleCount And 1L) <> 0L Then
                        _toneOutputs(ChannelIndex) = Not _toneOutputs(ChannelIndex)
                    End If

                    Dim TicksAfterLastToggle As Long = RemainingTicks Mod Period
                    If TicksAfterLastToggle = 0L Then
                        Counter = Period
                    Else
                        Counter = Period - CInt(TicksAfterLastToggle)
                    End If
                End If
            End If

            _toneCounters(ChannelIndex) = Counter
        Next
    End Sub

    ''' <summary>
    ''' Counts noise ticks the same way as the tones, but steps the shift register once per update,
    ''' because its state cannot be skipped ahead arithmetically.
    ''' </summary>
    Private Sub AdvanceNoiseAndEnvelope(ByVal tickCount As Long)
        Dim RemainingNoiseTicks As Long = tickCount

        If _noiseCounter <= 1 Then
            AdvanceNoiseOnce()
            _noiseCounter = _noisePeriodTicks
            RemainingNoiseTicks -= 1L
        End If

        If RemainingNoiseTicks > 0L Then
            If RemainingNoiseTicks < _noiseCounter Then
                _noiseCounter -= CInt(RemainingNoiseTicks)
            Else
                RemainingNoiseTicks -= _noiseCounter
                Dim NoiseUpdateCount As Long = 1L + (RemainingNoiseTicks \ _noisePeriodTicks)
                Dim NoiseUpdateIndex As Long = 1L
                While NoiseUpdateIndex <= NoiseUpdateCount
                    AdvanceNoiseOnce()
                    NoiseUpdateIndex += 1L
                End While

                Dim TicksAfterLastNoiseUpdate As Long = RemainingNoiseTicks Mod _noisePeriodTicks
                If TicksAfterLastNoiseUpdate = 0L Then
                    _noiseCounter = _noisePeriodTicks
                Else
                    _noiseCounter = _noisePeriodTicks - CInt(TicksAfterLastNoiseUpdate)
                End If
            End If
        End If

        ' A held envelope keeps both its level and its counter.
        If _envelopeHolding Then Exit Sub

        Dim RemainingEnvelopeTicks As Long = tickCount
        If _envelopeCounter <= 1 Then
            StepEnvelope()
            _envelopeCounter = _envelopePeriodTicks
            RemainingEnvelopeTicks -= 1L
        End If

        If RemainingEnvelopeTicks > 0L AndAlso Not _envelopeHolding Then
            If RemainingEnvelopeTicks < _envelopeCounter Then
                _envelopeCounter -= CInt(RemainingEnvelopeTicks)
            Else
                RemainingEnvelopeTicks -= _envelopeCounter
                Dim EnvelopeStepCount As Long = 1L + (RemainingEnvelopeTicks \ _envelopePeriodTicks)
                Dim EnvelopeStepIndex As Long = 1L
                While EnvelopeStepIndex <= EnvelopeStepCount
                    StepEnvelope()
                    ' Stops as soon as a step starts holding, so the remaining steps are
                    ' discarded.
                    If _envelopeHolding Then Exit While
                    EnvelopeStepIndex += 1L
                End While

                If _envelopeHolding Then
                    _envelopeCounter = _envelopePeriodTicks
                Else
                    Dim TicksAfterLastEnvelopeStep As Long = RemainingEnvelopeTicks Mod _envelopePeriodTicks
                    If TicksAfterLastEnvelopeStep = 0L Then
                        _envelopeCounter = _envelopePeriodTicks
                    Else
                        _envelopeCounter = _envelopePeriodTicks - CInt(TicksAfterLastEnvelopeStep)
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub AdvanceNoiseOnce()
        _noisePrescale = Not _noisePrescale
        If Not _noisePrescale Then
            ' The 17-bit register feeds bit 0 XOR bit 3 into bit 16. Example: 1 becomes $10000,
            ' and the output goes low.
            Dim FeedbackBit As Integer = (_noiseLfsr And &H1) Xor ((_noiseLfsr >> 3) And &H1)
            _noiseLfsr = (_noiseLfsr >> 1) Or (FeedbackBit << 16)
        End If
        _noiseOutput = (_noiseLfsr And &H1) <> 0
    End Sub

    Private Function GetTonePeriod(ByVal channel As Integer) As Integer
        Dim RegisterIndex As Integer = channel * 2
        ' Example: R0 = $34 and R1 = $12 give $234, because only the low nibble of R1 counts.
        Dim Period As Integer = _registers(RegisterIndex) Or ((_registers(RegisterIndex + 1) And &HF) << 8)
        If Period = 0 Then Period = 1
        Return Period
    End Function

    Private Function GetNoisePeriodTicks() As Integer
        Dim Period As Integer = _registers(6) And &H1F
        If Period = 0 Then Period = 1
        Return Period * NoiseTicksPerPeriodUnit
    End Function

    Private Function GetEnvelopePeriodTicks() As Integer
        ' Example: R11 = 0 and R12 = 1 give 256, so a step happens every 512 ticks.
        Dim Period As Integer = _registers(11) Or (CInt(_registers(12)) << 8)
        If Period = 0 Then Period = 1
        Return Period * EnvelopeTicksPerPeriodUnit
    End Function

    Private Function GetMixedLevel() As Double
        ' When all tone periods are 1 and noise is off on every channel, each channel gives a
        ' steady level relative to volume 8. Volume 8 gives 0, and volume 15 gives 0.8681089.
        If _tonePeriods(0) = 1 AndAlso
           _tonePeriods(1) = 1 AndAlso
           _tonePeriods(2) = 1 AndAlso
           (_registers(7) And &H38) = &H38 Then

            Dim EmulatedMixedLevel As Double = 0.0R
            For ChannelIndex As Integer = 0 To 2
                Dim EmulatedVolControl As Byte = _registers(8 + ChannelIndex)
                Dim EmulatedVolume As Integer = EmulatedVolControl And &HF
                If (EmulatedVolControl And &H10) <> 0 Then EmulatedVolume = _envelopeVolume
                EmulatedMixedLevel += VolumeTable(EmulatedVolume) - VolumeTable(8)
            Next
            Return EmulatedMixedLevel / 3.0R
        End If

        Dim MixerControl As Byte = _registers(7)
        Dim MixedLevel As Double = 0.0R

        For ChannelIndex As Integer = 0 To 2
            ' A clear bit n enables tone and a clear bit n+3 enables noise on channel n.
            Dim ToneEnabled As Boolean = (MixerControl And (1 << ChannelIndex)) = 0
            Dim NoiseEnabled As Boolean = (MixerControl And (1 << (ChannelIndex + 3))) = 0

            ' A channel with both tone and noise disabled stays high.
            Dim ChannelOutput As Boolean = True
            If ToneEnabled Then ChannelOutput = ChannelOutput AndAlso _toneOutputs(ChannelIndex)
            If NoiseEnabled Then ChannelOutput = ChannelOutput AndAlso _noiseOutput

            Dim VolumeControl As Byte = _registers(8 + ChannelIndex)
            Dim Volume As Integer = VolumeControl And &HF
            If (VolumeControl And &H10) <> 0 Then Volume = _envelopeVolume

            Dim Contribution As Double = VolumeTable(Volume)
            If ChannelOutput Then
                MixedLevel += Contribution
            Else
                MixedLevel -= Contribution
            End If
        Next

        ' Each channel adds or subtracts its amplitude, so the result lies between -1 and 1.
        Return MixedLevel / 3.0R
    End Function

    Private Sub RestartEnvelope()
        Dim Shape As Integer = _registers(13) And &HF

        ' Bit 3 continues, bit 2 ramps up from 0 instead of down from 15, bit 1 alternates and bit
        ' 0 holds.
        _envelopeContinue = (Shape And &H8) <> 0
        _envelopeAlternate = (Shape And &H2) <> 0
        _envelopeHold = (Shape And &H1) <> 0

        If (Shape And &H4) <> 0 Then
            _envelopeVolume = 0
            _envelopeDirection = 1
        Else
            _envelopeVolume = 15
            _envelopeDirection = -1
        End If

        ' A counter of 1 makes the first step happen on the next tick.
        _envelopeCounter = 1
        _envelopeHolding = False
    End Sub

    Private Sub StepEnvelope()
        Dim NextVolume As Integer = _envelopeVolume + _envelopeDirection

        ' A step that stays inside 0–15 just moves the level.
        If NextVolume >= 0 AndAlso NextVolume <= 15 Then
            _envelopeVolume = NextVolume
            Exit Sub
        End If

        If Not _envelopeContinue Then
            _envelopeVolume = 0
            _envelopeHolding = True
            Exit Sub
        End If

        ' The held level is the ramp's end, or its start when alternating. Example: shape $B ramps
        ' down and then holds at 15.
        If _envelopeHold Then
            If _envelopeAlternate Then
                _envelopeVolume = If(_envelopeDirection > 0, 0, 15)
            Else
                _envelopeVolume = If(_envelopeDirection > 0, 15, 0)
            End If
            _envelopeHolding = True
            Exit Sub
        End If

        ' Example: shape $E climbs to 15, then flips direction and restarts at 15 going down,
        ' which makes a triangle; shape $C jumps back to 0, which makes a sawtooth.
        If _envelopeAlternate Then
            _envelopeDirection = -_envelopeDirection
        End If

        _envelopeVolume = If(_envelopeDirection > 0, 0, 15)
    End Sub

End Class
End Namespace
