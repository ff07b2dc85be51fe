' Models the timing, port I/O and keyboard side of a 48K Spectrum ULA for the emulator. The CPU
' side drives it. UpdateTiming sets the current T-state and latches the virtual cursor keys once
' per frame. ReadPort and WritePort serve even-addressed ports, and GetContentionDelay and
' GetIOContentionDelay supply extra wait states from a table built once per frame layout. Border
' writes are kept as a time-stamped history that renderers query afterwards, so the border can be
' drawn per pixel. Keyboard state is an active-low eight-row matrix shared across threads under
' _keyboardSync, and optional text traces are written only while DiagnosticsEnabled is set.
Imports System.Text

Namespace SpectrumEmulator

    Public Class SpectrumULA
        ''' <summary>
        ''' Eight rows, each selected by one of address lines A8..A15 in ReadPort; each row holds
        ''' five key bits.
        ''' </summary>
        Private Const KeyboardRowCount As Integer = 8
        Private Const KeyboardColumnCount As Integer = 5

        ''' <summary>
        ''' Frame length is ScanlineCount times TStatesPerScanline: 312 × 224 = 69888.
        ''' </summary>
        Public Const FrameTStates As Integer = 69888
        Public Const TStatesPerScanline As Integer = 224
        Public Const ScanlineCount As Integer = 312
        ''' <summary>
        ''' Display starts after 64 whole scanlines (64 × 224 = 14336), and DisplayTStates covers
        ''' 192 lines (192 × 224 = 43008).
        ''' </summary>
        Public Const DisplayStartTState As Integer = 14336
        Public Const DisplayTStates As Integer = 43008
        Public Const ContentionStartTState As Integer = 14335
        Public Const ContentionEndTState As Integer = 57246
        ''' <summary>
        ''' InterruptWindowActive is true only for the first 32 T-states of each frame.
        ''' </summary>
        Public Const InterruptWindowTStates As Integer = 32

        Private _currentTState As Long
        Private _currentFrameTState As Integer
        ''' <summary>
        ''' Each row byte keeps its keys in bits 0..4, active low. 0x1F means nothing in the row is
        ''' pressed, and a cleared bit is a held key.
        ''' </summary>
        Private ReadOnly _keyboardRows(KeyboardRowCount - 1) As Byte
        Private ReadOnly _keyboardSync As New Object()
        ''' <summary>
        ''' Cursor flags are bit 0 left, bit 1 down, bit 2 up and bit 3 right. ReadPort reads only
        ''' the latched copy, which UpdateTiming refreshes when the frame number changes, so a key
        ''' stays fixed for a whole frame. The -1 latch frame forces a latch on the next timing
        ''' update.
        ''' </summary>
        Private _virtualCursorKeys As Byte
        Private _virtualCursorKeysLatched As Byte
        Private _virtualCursorLatchFrame As Long = -1
        Private _borderColour As Byte
        ''' <summary>
        ''' Colour in force before the oldest retained entry of _borderChanges. It is updated
        ''' whenever entries fall out of the history window, so lookups earlier than the window
        ''' still return the last known colour.
        ''' </summary>
        Private _borderHistoryBaseColour As Byte
        Private _earOutput As Boolean
        Private _micOutput As Boolean
        ''' <summary>
        ''' Entries are appended in call order, and the binary searches below assume their TState
        ''' values never decrease. Live entries run from _borderHistoryStartIndex to the end, and
        ''' the prefix before that index is dead space awaiting compaction.
        ''' </summary>
        Private ReadOnly _borderChanges As New List(Of BorderChange)()
        Private ReadOnly _borderChangesSync As New Object()
        Private _borderHistoryStartIndex As Integer
        Private Const BorderChangeHistoryLimit As Integer = 100000
        Private ReadOnly _tape As New SpectrumTape()
        Private ReadOnly _keyboardTrace As New StringBuilder()
        Private ReadOnly _keyboardEventTrace As New StringBuilder()
        Private Const KeyboardTraceLimit As Integer = 24000
        Private Const KeyboardEventTraceLimit As Integer = 4000
        Private ReadOnly _spaceEndToEndTrace As New StringBuilder()
        Private Const SpaceEndToEndTraceLimit As Integer = 24000
        Private ReadOnly _tapeBorderTrace As New StringBuilder()
        Private Const TapeBorderTraceLimit As Integer = 60000
        Private ReadOnly _tapeBorderTimingTrace As New StringBuilder()
        Private Const TapeBorderTimingTraceLimit As Integer = 24000
        ''' <summary>
        ''' T-state of the previous logged border change, used to print deltas. -1 means no change
        ''' has been logged yet.
        ''' </summary>
        Private _lastTapeBorderTimingTState As Long = -1
        Private _tapeBorderTimingEventCount As Integer
        Private ReadOnly _fePortDiagnosticTrace As New StringBuilder()
        Private Const FePortDiagnosticTraceLimit As Integer = 30000
        ''' <summary>
        ''' Snapshot of the last ReadPort taken with diagnostics on. TraceUlaRead and
        ''' TraceFePortDiagnostic read it afterwards, so those calls describe the most recent
        ''' diagnosed read.
        ''' </summary>
        Private _lastFeRawResult As Byte = &H1F
        Private _lastFeReturnedValue As Byte = &HA0
        Private _lastFeSelectedRows As String = ""
        Private _lastFeRow7 As Byte = &H1F
        Private Const UlaReadTraceCapacity As Integer = 512
        ''' <summary>
        ''' Fixed ring of the newest 512 FE reads. _ulaReadTraceNext is the next slot to write and
        ''' _ulaReadTraceCount saturates at capacity.
        ''' </summary>
        Private ReadOnly _ulaReadRecords(UlaReadTraceCapacity - 1) As UlaReadRecord
        Private _ulaReadTraceNext As Integer
        Private _ulaReadTraceCount As Integer

        ''' <summary>
        ''' Maps pixel (x, y) to its byte in the interleaved bitmap. Bits 6..7 of y give address
        ''' bits 11..12, bits 0..2 give bits 8..10, bits 3..5 give bits 5..7, and x/8 fills bits
        ''' 0..4. Example: x = 0 and y = 65 (0x41) gives 0x4000 | 0x800 | 0x100 = 0x4900.
        ''' </summary>
        Public Shared Function GetScreenAddress(ByVal x As Integer, ByVal y As Integer) As UShort
            If x < 0 OrElse x > &HFF Then
                Throw New ArgumentOutOfRangeException("x")
            End If
            If y < 0 OrElse y > &HBF Then
                Throw New ArgumentOutOfRangeException("y")
            End If

            Return CUShort(&H4000 Or ((y And &HC0) << 5) Or ((y And &H7) << 8) Or ((y And &H38) << 2) Or ((x >> 3) And &H1F))
        End Function

        ''' <summary>
        ''' Same layout as GetScreenAddress, but takes the byte column 0..31 directly instead of a
        ''' pixel x.
        ''' </summary>
        Public Shared Function GetScreenByteAddress(ByVal byteColumn As Integer, ByVal y As Integer) As UShort
            If byteColumn < 0 OrElse byteColumn > &H1F Then
                Throw New ArgumentOutOfRangeException("byteColumn")
            End If
            If y < 0 OrElse y > &HBF Then
                Throw New ArgumentOutOfRangeException("y")
            End If

            Return CUShort(&H4000 Or ((y And &HC0) << 5) Or ((y And &H7) << 8) Or ((y And &H38) << 2) Or byteColumn)
        End Function

        ''' <summary>
        ''' Attributes are linear, one byte per 8×8 cell and 32 cells per row. Example: x = 16 and y
        ''' = 65 gives 0x5800 + 8 × 32 + 2 = 0x5902.
        ''' </summary>
        Public Shared Function GetAttributeAddress(ByVal x As Integer, ByVal y As Integer) As UShort
            If x < 0 OrElse x > &HFF Then
                Throw New ArgumentOutOfRangeException("x")
            End If
            If y < 0 OrElse y > &HBF Then
                Throw New ArgumentOutOfRangeException("y")
            End If

            Return CUShort(&H5800 + ((y \ 8) * 32) + (x \ 8))
        End Function

        ''' <summary>
        ''' Built once per process and shared by every instance. Each index is a frame T-state
        ''' 0..69887.
        ''' </summary>
        Private Shared ReadOnly ContentionDelayByTState As Integer() = CreateContentionDelayTable()

        Private Shared Function CreateContentionDelayTable() As Integer()
            Dim delays(FrameTStates - 1) As Integer

            ' For each T-state from 14335 to 57246, the offset within its 224-T line picks the
            ' delay. In the first 128 T-states of a line, offsets mod 8 give 6, 5, 4, 3, 2, 1, and
            ' phases 6 and 7 keep the array's default 0. The remaining 96 T-states of each line
            ' stay 0. Example: T14335 gives 6, T14341 gives 0, and T14463 (offset 128) gives 0.
            For ulaState As Integer = ContentionStartTState To ContentionEndTState
                Dim lineOffset As Integer = (ulaState - ContentionStartTState) Mod TStatesPerScanline

                If lineOffset < 128 Then
                    Select Case lineOffset Mod 8
                        Case 0
                            delays(ulaState) = 6
                        Case 1
                            delays(ulaState) = 5
                        Case 2
                            delays(ulaState) = 4
                        Case 3
                            delays(ulaState) = 3
                        Case 4
                            delays(ulaState) = 2
                        Case 5
                            delays(ulaState) = 1
                    End Select
                End If
            Next

            Return delays
        End Function

        Public Property DiagnosticsEnabled As Boolean = False

        Public ReadOnly Property SpaceEndToEndTrace As String
            Get
                Return _spaceEndToEndTrace.ToString()
            End Get
        End Property

        Public ReadOnly Property FePortDiagnosticTrace As String
            Get
                Return _fePortDiagnosticTrace.ToString()
            End Get
        End Property

        Public ReadOnly Property UlaReadTrace As String
            Get
                Dim builder As New StringBuilder()
                Dim count As Integer = _ulaReadTraceCount
                ' Index of the oldest record: step back count slots from the next write position,
                ' wrapping with the added capacity. Example: with a full buffer and next = 5, the
                ' output starts at slot 5. With 3 records and next = 3, it starts at slot 0.
                Dim startOffset As Integer = (_ulaReadTraceNext - count + UlaReadTraceCapacity) Mod UlaReadTraceCapacity

                builder.AppendLine("Recent ULA FE reads (" & count.ToString() & ")")
                builder.AppendLine("T-state       PC    AF    BC    PORT  VALUE RAW  ROWS ROW7  LINE POS")

                For i As Integer = 0 To count - 1
                    Dim record As UlaReadRecord = _ulaReadRecords((startOffset + i) Mod UlaReadTraceCapacity)
                    builder.Append(record.TState.ToString("N0").PadLeft(12)).Append(" ")
                    builder.Append(record.PC.ToString("X4")).Append(" ")
                    builder.Append(record.AF.ToString("X4")).Append(" ")
                    builder.Append(record.BC.ToString("X4")).Append(" ")
                    builder.Append(record.Port.ToString("X4")).Append(" ")
                    builder.Append(record.Value.ToString("X2")).Append(" ")
                    builder.Append(record.RawResult.ToString("X2")).Append(" ")
                    builder.Append(record.RowMask.ToString("X2")).Append(" ")
                    builder.Append(record.Row7.ToString("X2")).Append(" ")
                    builder.Append(record.Scanline.ToString("000")).Append(" ")
                    builder.Append(record.TStateInScanline.ToString("000"))
                    builder.AppendLine()
                Next

                Return builder.ToString()
            End Get
        End Property

        Public ReadOnly Property TapeBorderTrace As String
            Get
                Return _tapeBorderTrace.ToString()
            End Get
        End Property

        Public ReadOnly Property TapeBorderTimingTrace As String
            Get
                Return _tapeBorderTimingTrace.ToString()
            End Get
        End Property

        ''' <summary>
        ''' Resets the delta baseline and event counter as well, so the next logged border change
        ''' shows "-" for its delta and N=0001.
        ''' </summary>
        Public Sub ClearTapeBorderTimingTrace()
            _tapeBorderTimingTrace.Clear()
            _lastTapeBorderTimingTState = -1
            _tapeBorderTimingEventCount = 0
        End Sub

        Public Sub ClearSpaceEndToEndTrace()
            _spaceEndToEndTrace.Clear()
        End Sub

        ''' <summary>
        ''' Unlike the rolling keyboard traces, this one stops accepting lines once it reaches its
        ''' limit and resumes only after ClearSpaceEndToEndTrace or ClearKeyboardTrace.
        ''' </summary>
        Private Sub TraceSpaceEndToEnd(ByVal text As String)
            SyncLock _spaceEndToEndTrace
                If _spaceEndToEndTrace.Length >= SpaceEndToEndTraceLimit Then
                    Return
                End If

                _spaceEndToEndTrace.AppendLine(Date.Now.ToString("HH:mm:ss.fff") & " " & text)
            End SyncLock
        End Sub

        Public ReadOnly Property KeyboardTrace As String
            Get
                Return _keyboardTrace.ToString()
            End Get
        End Property

        Public ReadOnly Property KeyboardEventTrace As String
            Get
                Return _keyboardEventTrace.ToString()
            End Get
        End Property

        ''' <summary>
        ''' Clears every text trace and empties the UlaReadTrace ring by zeroing its indices.
        ''' Records stay in the array but are no longer reported.
        ''' </summary>
        Public Sub ClearKeyboardTrace()
            _keyboardTrace.Clear()
            _keyboardEventTrace.Clear()
            _spaceEndToEndTrace.Clear()
            _tapeBorderTrace.Clear()
            _tapeBorderTimingTrace.Clear()
            _lastTapeBorderTimingTState = -1
            _tapeBorderTimingEventCount = 0
            _fePortDiagnosticTrace.Clear()
            _ulaReadTraceNext = 0
            _ulaReadTraceCount = 0
            _keyboardEventTrace.Clear()
        End Sub

        ''' <summary>
        ''' Rolling log: when the buffer is at or over its limit, the oldest line is dropped before
        ''' the new one is appended, so the size stays near the limit. If the buffer holds no line
        ''' break, it is cleared instead.
        ''' </summary>
        Private Sub TraceKeyboard(ByVal text As String)
            If _keyboardTrace.Length >= KeyboardTraceLimit Then
                Dim firstNewLine As Integer = _keyboardTrace.ToString().IndexOf(Environment.NewLine, StringComparison.Ordinal)
                If firstNewLine >= 0 Then
                    _keyboardTrace.Remove(0, firstNewLine + Environment.NewLine.Length)
                Else
                    _keyboardTrace.Clear()
                End If
            End If

            _keyboardTrace.AppendLine(Date.Now.ToString("HH:mm:ss.fff") & " " & text)
        End Sub

        ''' <summary>
        ''' Same rolling policy as TraceKeyboard, with the smaller KeyboardEventTraceLimit.
        ''' </summary>
        Private Sub TraceKeyboardEvent(ByVal text As String)
            If _keyboardEventTrace.Length >= KeyboardEventTraceLimit Then
                Dim firstNewLine As Integer = _keyboardEventTrace.ToString().IndexOf(Environment.NewLine, StringComparison.Ordinal)
                If firstNewLine >= 0 Then
                    _keyboardEventTrace.Remove(0, firstNewLine + Environment.NewLine.Length)
                Else
                    _keyboardEventTrace.Clear()
                End If
            End If

            _keyboardEventTrace.AppendLine(Date.Now.ToString("HH:mm:ss.fff") & " " & text)
        End Sub

        Public ReadOnly Property CurrentTState As Long
            Get
                Return _currentTState
            End Get
        End Property

        Public ReadOnly Property CurrentFrameTState As Integer
            Get
                Return _currentFrameTState
            End Get
        End Property

        Public ReadOnly Property CurrentScanline As Integer
            Get
                Dim line As Integer = _currentFrameTState \ TStatesPerScanline

                If line < 8 Then
                    Return -1
                End If

                Return line
            End Get
        End Property

        Public ReadOnly Property TStateInScanline As Integer
            Get
                Return _currentFrameTState Mod TStatesPerScanline
            End Get
        End Property

        Public ReadOnly Property DisplayActive As Boolean
            Get
                Return _currentFrameTState >= DisplayStartTState AndAlso _currentFrameTState < (DisplayStartTState + DisplayTStates)
            End Get
        End Property

        Public ReadOnly Property ContentionActive As Boolean
            Get
                Return _currentFrameTState >= ContentionStartTState AndAlso _currentFrameTState <= ContentionEndTState
            End Get
        End Property

        Public ReadOnly Property InterruptWindowActive As Boolean
            Get
                Return _currentFrameTState < InterruptWindowTStates
            End Get
        End Property

        ''' <summary>
        ''' Negative totals are clamped to 0. The frame T-state is the total modulo 69888, e.g.
        ''' 140000 gives frame 2 at T224. When the frame number differs from the last latched one,
        ''' the current virtual cursor flags are copied for ReadPort to use during that frame.
        ''' </summary>
        Public Sub UpdateTiming(ByVal totalTStates As Long)
            If totalTStates < 0 Then
                totalTStates = 0
            End If

            _currentTState = totalTStates
            _currentFrameTState = CInt(totalTStates Mod FrameTStates)

            Dim frameNumber = totalTStates \ FrameTStates
            If frameNumber <> _virtualCursorLatchFrame Then
                SyncLock _keyboardSync
                    _virtualCursorKeysLatched = _virtualCursorKeys
                    _virtualCursorLatchFrame = frameNumber
                End SyncLock
            End If
        End Sub

        Public Function GetContentionWindowDiagnostic() As String
            Dim builder As New StringBuilder()
            Dim mismatchCount As Integer = 0
            Dim expectedPattern As Integer() = {6, 5, 4, 3, 2, 1, 0, 0}

            builder.AppendLine("=== ULA 48K CONTENTION WINDOW ===")
            builder.AppendLine("Frame T-states:    " & FrameTStates.ToString())
            builder.AppendLine("Display start:     " & DisplayStartTState.ToString())
            builder.AppendLine("Display end:       " & (DisplayStartTState + DisplayTStates - 1).ToString())
            builder.AppendLine("Contention start:  " & ContentionStartTState.ToString())
            builder.AppendLine("Contention end:    " & ContentionEndTState.ToString())
            builder.AppendLine("Pattern:           6,5,4,3,2,1,0,0")
            builder.AppendLine()

            For scanLine As Integer = 0 To 191
                Dim windowStart As Integer = ContentionStartTState + (scanLine * TStatesPerScanline)

                For i As Integer = 0 To 7
                    If GetContentionDelay(windowStart + i) <> expectedPattern(i) Then
                        mismatchCount += 1
                    End If
                Next

                If scanLine < 2 OrElse scanLine >= 190 Then
                    builder.AppendLine(String.Format(
                        System.Globalization.CultureInfo.InvariantCulture,
                        "Line {0:000}: T{1}..T{2}, pattern {3},{4},{5},{6},{7},{8},{9},{10}",
                        scanLine,
                        windowStart,
                        windowStart + 127,
                        GetContentionDelay(windowStart),
                        GetContentionDelay(windowStart + 1),
                        GetContentionDelay(windowStart + 2),
                        GetContentionDelay(windowStart + 3),
                        GetContentionDelay(windowStart + 4),
                        GetContentionDelay(windowStart + 5),
                        GetContentionDelay(windowStart + 6),
                        GetContentionDelay(windowStart + 7)
                    ))
                End If
            Next

            Dim firstFree As Integer = 14463
            Dim finalFree As Integer = ContentionEndTState

            builder.AppendLine()
            builder.AppendLine("First free T-state after first window: " & firstFree.ToString())
            builder.AppendLine("First free T-state after final window: " & (finalFree + 1).ToString())
            builder.AppendLine("Pattern mismatches across 192 lines: " & mismatchCount.ToString())
            builder.AppendLine("Boundary probes: T14334=" & GetContentionDelay(14334).ToString() & _
                               " T14335=" & GetContentionDelay(ContentionStartTState).ToString() & _
                               " T14342=" & GetContentionDelay(14342).ToString() & _
                               " T14343=" & GetContentionDelay(14343).ToString() & _
                               " T57246=" & GetContentionDelay(ContentionEndTState).ToString() & _
                               " T57247=" & GetContentionDelay(57247).ToString())

            Return builder.ToString().TrimEnd()
        End Function

        ''' <summary>
        ''' Returns what the data bus would hold at frameTState if the ULA is fetching screen
        ''' memory, and 0xFF otherwise. Fetching starts at T14338. In each line's first 128
        ''' T-states, each 8-T group fetches during its first four T-states: pixel, attribute,
        ''' pixel, attribute for two adjacent columns. Example: T14338 reads 0x4000, T14339 reads
        ''' 0x5800, T14340 reads 0x4001, T14341 reads 0x5801, and T14342 gives 0xFF.
        ''' </summary>
        Public Shared Function GetFloatingBusValue(ByVal machine As SpectrumMachine, ByVal frameTState As Integer) As Byte
            If machine Is Nothing Then
                Throw New ArgumentNullException("machine")
            End If

            ' A negative frameTState stays negative after Mod, so it falls under the 14338 test
            ' and yields 0xFF.
            Dim frameOffset As Integer = frameTState Mod FrameTStates
            If frameOffset < 14338 Then Return &HFF

            Dim linePhase As Integer = frameOffset - 14338
            Dim scanLine As Integer = linePhase \ TStatesPerScanline
            If scanLine < 0 OrElse scanLine >= 192 Then Return &HFF

            Dim lineOffset As Integer = linePhase Mod TStatesPerScanline
            If lineOffset < 0 OrElse lineOffset >= 128 Then Return &HFF

            Dim cyclePhase As Integer = lineOffset Mod 8
            If cyclePhase >= 4 Then Return &HFF

            Dim column As Integer = (lineOffset \ 8 * 2) + (cyclePhase \ 2)
            If column < 0 OrElse column > &H1F Then Return &HFF

            If (cyclePhase And 1) = 0 Then
                Return machine.ReadScreenMemory(GetScreenByteAddress(column, scanLine))
            End If

            ' column × 8 turns the byte column back into a pixel x, so GetAttributeAddress picks
            ' the matching cell.
            Return machine.ReadScreenMemory(GetAttributeAddress(column * 8, scanLine))
        End Function

        ''' <summary>
        ''' Any T-state outside 0..69887 yields 0 rather than wrapping. GetIOContentionDelay relies
        ''' on this when its stepping runs past the end of the frame.
        ''' </summary>
        Public Function GetContentionDelay(ByVal frameTState As Integer) As Integer
            If frameTState < 0 OrElse frameTState >= FrameTStates Then
                Return 0
            End If

            Return ContentionDelayByTState(frameTState)
        End Function

        ''' <summary>
        ''' Returns only the extra wait states for an I/O cycle at frameTState, not the base cycle
        ''' length. The high address byte decides whether the early T-states are contended
        ''' (0x40..0x7F), and bit 0 decides whether the ULA takes part. Example: port 0x40FE at
        ''' T14335 adds 6, then steps to T14342, where the delay is 0, giving 6 in total.
        ''' </summary>
        Public Function GetIOContentionDelay(ByVal port As UShort,
                                             ByVal frameTState As Long) As Integer
            Dim highAddressByte = (port >> 8) And &HFF
            Dim isHighAddressInContended As Boolean = highAddressByte >= &H40 AndAlso
                                                      highAddressByte <= &H7F
            Dim current As Integer = CInt(frameTState Mod FrameTStates)
            Dim totalDelay As Integer = 0

            ' Even port: one contention check for the address phase (if its high byte is
            ' contended), then a second check after stepping past it. If the high byte is not
            ' contended, only the second check is applied, one T-state on.
            If (port And &H1) = 0 Then
                If isHighAddressInContended Then
                    Dim firstDelay = GetContentionDelay(current)
                    totalDelay += firstDelay
                    current += firstDelay + 1

                    Dim secondDelay = GetContentionDelay(current)
                    totalDelay += secondDelay
                Else
                    current += 1
                    totalDelay += GetContentionDelay(current)
                End If
            Else
                ' Odd port with a contended high byte: four successive checks, each moving past
                ' the previous delay plus one T-state. An odd port outside 0x40..0x7F adds
                ' nothing.
                If isHighAddressInContended Then
                    For i = 1 To 4
                        Dim delay = GetContentionDelay(current)
                        totalDelay += delay
                        current += delay + 1
                    Next
                End If
            End If

            Return totalDelay
        End Function

        Public Function GetTimingSummary() As String
            Return String.Format(
                System.Globalization.CultureInfo.InvariantCulture,
                "T={0} FRAME-T={1} LINE={2} LINE-T={3} DISPLAY={4} CONTENTION={5} INT-WINDOW={6}",
                _currentTState,
                _currentFrameTState,
                CurrentScanline,
                TStateInScanline,
                If(DisplayActive, 1, 0),
                If(ContentionActive, 1, 0),
                If(InterruptWindowActive, 1, 0))
        End Function

        Public ReadOnly Property BorderColour As Byte
            Get
                Return _borderColour
            End Get
        End Property

        Public ReadOnly Property MicOutput As Boolean
            Get
                Return _micOutput
            End Get
        End Property

        Public ReadOnly Property EarOutput As Boolean
            Get
                Return _earOutput
            End Get
        End Property

        ''' <summary>
        ''' Packs MIC into bit 3 and EAR into bit 4, the same positions they had in the byte written
        ''' to the port.
        ''' </summary>
        Public ReadOnly Property BeeperOutputState As Byte
            Get
                Return CByte(If(_micOutput, 8, 0) Or If(_earOutput, 16, 0))
            End Get
        End Property

        Public ReadOnly Property Tape As SpectrumTape
            Get
                Return _tape
            End Get
        End Property

        Public Sub New()
            Reset()
        End Sub

        ''' <summary>
        ''' Puts the border, beeper, tape and keyboard back to power-on state. UpdateTiming(0)
        ''' latches frame 0, and then the latch frame is set back to -1, so the next timing update
        ''' latches the cursor keys again.
        ''' </summary>
        Public Sub Reset()
            _borderColour = 0
            _borderHistoryBaseColour = 0
            UpdateTiming(0)

            SyncLock _borderChangesSync
                _borderChanges.Clear()
                _borderHistoryStartIndex = 0
            End SyncLock

            _tapeBorderTimingTrace.Clear()
            _lastTapeBorderTimingTState = -1
            _tapeBorderTimingEventCount = 0
            _earOutput = False
            _micOutput = False

            _tape.TapeReset()

            SyncLock _keyboardSync
                For index = 0 To KeyboardRowCount - 1
                    _keyboardRows(index) = &H1F
                Next
                _virtualCursorKeys = 0
                _virtualCursorKeysLatched = 0
                _virtualCursorLatchFrame = -1
            End SyncLock
            _keyboardTrace.Clear()
        End Sub

        Public Function ReadPort(ByVal port As UShort) As Byte
            Return ReadPort(port, 0, DiagnosticsEnabled)
        End Function

        Public Function ReadPort(ByVal port As UShort, ByVal tState As Long) As Byte
            Return ReadPort(port, tState, DiagnosticsEnabled)
        End Function

        ''' <summary>
        ''' Odd addresses are not decoded here and read as 0xFF. For an even address, each row whose
        ''' select bit (A8 + row) is 0 is ANDed into the 5-bit result, so several rows can be read
        ''' at once. Example: 0x7FFE has only A15 low and reads row 7. 0x00FE reads all eight rows.
        ''' </summary>
        Public Function ReadPort(ByVal port As UShort,
                                 ByVal tState As Long,
                                 ByVal diagnosticsEnabled As Boolean) As Byte
            If (port And &H1) <> 0 Then
                Return &HFF
            End If

            Dim result As Byte = &H1F
            Dim selectedRows As String = Nothing
            Dim feRow7 As Byte = &H1F

            SyncLock _keyboardSync
                feRow7 = _keyboardRows(7)

                For row = 0 To KeyboardRowCount - 1
                    Dim selectMask = (1 << (row + 8)) And &HFF00

                    If (port And selectMask) = 0 Then
                        result = result And _keyboardRows(row)

                        If diagnosticsEnabled Then
                            If selectedRows Is Nothing Then
                                selectedRows = row.ToString() & "=" & _keyboardRows(row).ToString("X2")
                            Else
                                selectedRows &= "," & row.ToString() & "=" & _keyboardRows(row).ToString("X2")
                            End If
                        End If
                    End If
                Next

                ' When any latched cursor flag is set, the bit 0 key of row 0 reads as pressed
                ' whenever row 0 is selected. Each direction also clears one key bit: left clears
                ' bit 4 in row 3, and down, up and right clear bits 4, 3 and 2 in row 4.
                If (_virtualCursorKeysLatched And &HF) <> 0 Then
                    If (port And &H100) = 0 Then result = result And Not &H1
                    If (_virtualCursorKeysLatched And &H1) <> 0 AndAlso (port And &H800) = 0 Then result = result And Not &H10
                    If (_virtualCursorKeysLatched And &H2) <> 0 AndAlso (port And &H1000) = 0 Then result = result And Not &H10
                    If (_virtualCursorKeysLatched And &H4) <> 0 AndAlso (port And &H1000) = 0 Then result = result And Not &H8
                    If (_virtualCursorKeysLatched And &H8) <> 0 AndAlso (port And &H1000) = 0 Then result = result And Not &H4
                End If
            End SyncLock

            ' Bits 7 and 5 always read as 1. Bit 6 is the EAR input: it is set from the last EAR
            ' output written to the port, or from the tape level at tState, which is consulted for
            ' TZX tapes and for any tape while it plays.
            Dim returnedValue As Byte = CByte(result Or &HA0)
            Dim earInput As Boolean = _earOutput
            If _tape.IsTzx OrElse _tape.IsPlaying Then
                earInput = earInput OrElse _tape.TapeGetEarLevel(tState)
            End If
            If earInput Then
                returnedValue = returnedValue Or &H40
            End If

            ' The snapshot fields are written only on diagnosed reads, so TraceUlaRead and
            ' TraceFePortDiagnostic show values from the last such read.
            If diagnosticsEnabled Then
                _lastFeRawResult = result
                _lastFeReturnedValue = returnedValue
                _lastFeSelectedRows = If(selectedRows, "")
                _lastFeRow7 = feRow7

                If port = &H7FFE Then
                    TraceSpaceEndToEnd("ULA-IN PORT=7FFE ROW7=" & feRow7.ToString("X2") &
                                       " RESULT=" & returnedValue.ToString("X2") &
                                       " SELECTED=" & If(selectedRows Is Nothing, "none", selectedRows))
                End If

                TraceKeyboard("READ PORT=" & port.ToString("X4") &
                              " SELECTED=" & If(selectedRows Is Nothing, "none", selectedRows) &
                              " RESULT=" & returnedValue.ToString("X2"))
            End If

            Return returnedValue
        End Function

        ''' <summary>
        ''' Appends one record to the 512-slot ring, overwriting the oldest when full. Odd ports are
        ''' ignored. RowMask is the inverted high address byte, so a set bit means that row was
        ''' selected: 0x7FFE gives 0x80. Scanline and position are raw frame positions, without
        ''' CurrentScanline's -1 rule.
        ''' </summary>
        Public Sub TraceUlaRead(ByVal tState As Long,
                                ByVal pc As UShort,
                                ByVal cpuAf As UShort,
                                ByVal bc As UShort,
                                ByVal port As UShort,
                                ByVal value As Byte)
            If (port And &H1) <> 0 Then Return

            Dim frameTState As Integer = CInt(tState Mod FrameTStates)
            Dim record As New UlaReadRecord With {
                .TState = tState,
                .PC = pc,
                .AF = cpuAf,
                .BC = bc,
                .Port = port,
                .Value = value,
                .RawResult = _lastFeRawResult,
                .RowMask = CByte(((Not port) >> 8) And &HFF),
                .Row7 = _lastFeRow7,
                .Scanline = frameTState \ TStatesPerScanline,
                .TStateInScanline = frameTState Mod TStatesPerScanline
            }

            _ulaReadRecords(_ulaReadTraceNext) = record
            _ulaReadTraceNext = (_ulaReadTraceNext + 1) Mod UlaReadTraceCapacity
            If _ulaReadTraceCount < UlaReadTraceCapacity Then _ulaReadTraceCount += 1
        End Sub

        Public Sub TraceFePortDiagnostic(ByVal tState As Long,
                                         ByVal pc As UShort,
                                         ByVal cpuAf As UShort,
                                         ByVal value As Byte)
            ' Does nothing without diagnostics and stops logging once the trace reaches its limit.
            ' A is the high byte of cpuAf and F is the low byte.
            If Not DiagnosticsEnabled OrElse _fePortDiagnosticTrace.Length >= FePortDiagnosticTraceLimit Then Return

            _fePortDiagnosticTrace.AppendLine(
                "ULA-FE T=" & tState.ToString("N0") &
                " PC=" & pc.ToString("X4") &
                " CPU-A=" & CByte(cpuAf >> 8).ToString("X2") &
                " CPU-F=" & CByte(cpuAf And &HFF).ToString("X2") &
                " RAW=" & _lastFeRawResult.ToString("X2") &
                " RETURN=" & value.ToString("X2") &
                " LASTRETURN=" & _lastFeReturnedValue.ToString("X2") &
                " ROW7=" & _lastFeRow7.ToString("X2") &
                " SELECTED=" & If(_lastFeSelectedRows.Length = 0, "none", _lastFeSelectedRows) &
                " EAR=" & If((value And &H40) <> 0, "1", "0") &
                " KBDLOW=" & CByte(value And &H1F).ToString("X2"))
        End Sub

        ''' <summary>
        ''' Changes made through this overload are stored at T-state 0 in the border history.
        ''' </summary>
        Public Sub WritePort(ByVal port As UShort, ByVal value As Byte)
            WritePort(port, value, 0)
        End Sub

        ''' <summary>
        ''' Odd ports are ignored. Bits 0..2 set the border, bit 3 MIC and bit 4 EAR. A history
        ''' entry is added only when the border colour actually changes, and tState should never go
        ''' below the previous call's, because the lookups binary-search the history by T-state.
        ''' </summary>
        Public Sub WritePort(ByVal port As UShort, ByVal value As Byte, ByVal tState As Long)
            If (port And &H1) <> 0 Then
                Return
            End If

            Dim previousBorderColour = _borderColour
            Dim newBorderColour = CByte(value And &H7)
            If newBorderColour <> previousBorderColour Then
                _borderColour = newBorderColour
                SyncLock _borderChangesSync
                    ' Keeps at most 100000 live entries. When full, the oldest live entry's colour
                    ' becomes the base colour and the start index moves on. The dead prefix is
                    ' removed in one RemoveRange only once it reaches the limit and is at least
                    ' half the list, which spreads the copying cost over many writes.
                    If _borderChanges.Count - _borderHistoryStartIndex >= BorderChangeHistoryLimit Then
                        _borderHistoryBaseColour = _borderChanges(_borderHistoryStartIndex).Colour
                        _borderHistoryStartIndex += 1

                        If _borderHistoryStartIndex >= BorderChangeHistoryLimit AndAlso
                           _borderHistoryStartIndex * 2 >= _borderChanges.Count Then
                            _borderChanges.RemoveRange(0, _borderHistoryStartIndex)
                            _borderHistoryStartIndex = 0
                        End If
                    End If

                    _borderChanges.Add(New BorderChange(tState, newBorderColour))
                End SyncLock

                ' Logs only while a tape is loaded. DELTA is the T-state gap since the previous
                ' logged change, and FRAME, LINE and POS split tState using the frame and line
                ' lengths.
                If DiagnosticsEnabled AndAlso _tape.IsLoaded AndAlso _tapeBorderTimingTrace.Length < TapeBorderTimingTraceLimit Then
                    Dim deltaText As String
                    If _lastTapeBorderTimingTState < 0 Then
                        deltaText = "-"
                    Else
                        deltaText = (tState - _lastTapeBorderTimingTState).ToString("N0")
                    End If

                    Dim frameTState As Long = tState Mod FrameTStates
                    Dim scanline As Long = frameTState \ TStatesPerScanline
                    Dim modelSlot As Long = frameTState Mod TStatesPerScanline

                    _tapeBorderTimingEventCount += 1
                    _tapeBorderTimingTrace.AppendLine(
                        "BORDER-TIMING N=" & _tapeBorderTimingEventCount.ToString("0000") &
                        " T=" & tState.ToString("N0") &
                        " DELTA=" & deltaText &
                        " COLOUR=" & newBorderColour.ToString() &
                        " OLD=" & previousBorderColour.ToString() &
                        " FRAME=" & frameTState.ToString("00000") &
                        " LINE=" & scanline.ToString("000") &
                        " POS=" & modelSlot.ToString("000"))
                    _lastTapeBorderTimingTState = tState
                End If
            End If

            _micOutput = (value And &H8) <> 0

            If DiagnosticsEnabled AndAlso _tape.IsLoaded AndAlso _tapeBorderTrace.Length < TapeBorderTraceLimit Then
                _tapeBorderTrace.AppendLine(
                    "ULA-BORDER-OUT PORT=" & port.ToString("X4") &
                    " T=" & tState.ToString("N0") &
                    " VALUE=" & value.ToString("X2") &
                    " BORDER=" & _borderColour.ToString() &
                    " OLD=" & previousBorderColour.ToString() &
                    " EAROUT=" & If((value And &H10) <> 0, "1", "0") &
                    " MIC=" & If((value And &H8) <> 0, "1", "0"))
            End If

            ' EAR is updated last. ReadPort ORs this value into its bit 6, so a set EAR output
            ' reads back as 1 whatever the tape level.
            Dim newEarOutput As Boolean = (value And &H10) <> 0
            _earOutput = newEarOutput
        End Sub

        ''' <summary>
        ''' Binary search for the last live entry whose TState is at or before tState. With equal
        ''' T-states, the later entry wins because the search keeps moving right. Example: with
        ''' changes at T100 (colour 2) and T500 (colour 5), T300 gives 2, T600 gives 5, and T50
        ''' gives the base colour.
        ''' </summary>
        Public Function GetBorderColourAt(ByVal tState As Long) As Byte
            Dim result As Byte
            SyncLock _borderChangesSync
                Dim first As Integer = _borderHistoryStartIndex
                Dim last As Integer = _borderChanges.Count - 1
                If first > last Then
                    result = _borderHistoryBaseColour
                    Return result
                End If

                Dim found = -1
                While first <= last
                    Dim middle = first + ((last - first) \ 2)
                    If _borderChanges(middle).TState <= tState Then
                        found = middle
                        first = middle + 1
                    Else
                        last = middle - 1
                    End If
                End While

                If found >= _borderHistoryStartIndex Then
                    result = _borderChanges(found).Colour
                Else
                    result = _borderHistoryBaseColour
                End If
            End SyncLock
            Return result
        End Function

        ''' <summary>
        ''' Returns a new array of pixelCount colours, or an empty array when pixelCount is zero or
        ''' negative.
        ''' </summary>
        Public Function GetBorderColoursForScanline(ByVal firstPixelTState As Long,
                                                    ByVal pixelCount As Integer) As Byte()
            If pixelCount <= 0 Then Return Array.Empty(Of Byte)()

            Dim colours(pixelCount - 1) As Byte
            GetBorderColoursForScanline(firstPixelTState, pixelCount, colours)
            Return colours
        End Function

        ''' <summary>
        ''' Fills destination with one colour per pixel, two pixels per T-state. One binary search
        ''' finds the colour at firstPixelTState, then a forward walk applies later changes as
        ''' pixels pass them. Example: start T1000 with 8 pixels covers T1000..1003, so a change at
        ''' T1002 colours pixels 4..7.
        ''' </summary>
        Public Sub GetBorderColoursForScanline(ByVal firstPixelTState As Long,
                                               ByVal pixelCount As Integer,
                                               ByVal destination As Byte())
            If pixelCount <= 0 Then Return
            If destination Is Nothing Then Throw New ArgumentNullException(NameOf(destination))
            If destination.Length < pixelCount Then Throw New ArgumentException("The destination buffer is shorter than pixelCount.", NameOf(destination))

            SyncLock _borderChangesSync
                Dim historyStart As Integer = _borderHistoryStartIndex
                Dim lastChange As Integer = _borderChanges.Count - 1

                Dim examined As Integer = historyStart
                Dim currentColour As Byte = _borderHistoryBaseColour

                If historyStart <= lastChange Then
                    Dim left As Integer = historyStart
                    Dim right As Integer = lastChange
                    Dim found As Integer = -1

                    While left <= right
                        Dim middle As Integer = left + ((right - left) \ 2)

                        If _borderChanges(middle).TState <= firstPixelTState Then
                            found = middle
                            left = middle + 1
                        Else
                            right = middle - 1
                        End If
                    End While

                    If found >= historyStart Then
                        currentColour = _borderChanges(found).Colour
                        examined = found + 1
                    End If
                End If

                For i As Integer = 0 To pixelCount - 1
                    Dim pixelTState As Long = firstPixelTState + (i \ 2)

                    While examined <= lastChange AndAlso _borderChanges(examined).TState <= pixelTState
                        currentColour = _borderChanges(examined).Colour
                        examined += 1
                    End While

                    destination(i) = currentColour
                Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' Frame numbers count from 1: frame 2 at T100 maps to 69888 + 100 = 69988. Frames 0 and 1
        ''' both map to the first frame, and frameTState is clamped to 0..69887.
        ''' </summary>
        Public Function GetBorderColourAtFrame(ByVal frameNumber As Long, ByVal frameTState As Integer) As Byte
            Dim totalTState = Math.Max(0L, frameNumber - 1) * FrameTStates + Math.Max(0, Math.Min(frameTState, FrameTStates - 1))
            Return GetBorderColourAt(totalTState)
        End Function

        ''' <summary>
        ''' Clears the key's bit, because rows are active low. row must be 0..7 and column 0..4, or
        ''' ValidateKey throws before any state changes.
        ''' </summary>
        Public Sub KeyDown(ByVal row As Integer, ByVal column As Integer)
            ValidateKey(row, column)
            Dim rowBefore As Byte
            Dim rowAfter As Byte

            SyncLock _keyboardSync
                rowBefore = _keyboardRows(row)
                _keyboardRows(row) = CByte(_keyboardRows(row) And Not (1 << column))
                rowAfter = _keyboardRows(row)
            End SyncLock
            If DiagnosticsEnabled Then
                TraceSpaceEndToEnd("KEY DOWN row=" & row.ToString() & " col=" & column.ToString() & " ROW7=" & rowAfter.ToString("X2"))
                TraceKeyboardEvent("KEY DOWN row=" & row.ToString() & " col=" & column.ToString() & " BEFORE=" & rowBefore.ToString("X2") & " AFTER=" & rowAfter.ToString("X2"))
            End If
        End Sub

        ''' <summary>
        ''' Replaces all four flags at once. ReadPort sees them only after the next frame change in
        ''' UpdateTiming.
        ''' </summary>
        Public Sub SetVirtualCursorState(ByVal left As Boolean, ByVal down As Boolean, ByVal up As Boolean, ByVal right As Boolean)
            Dim keys As Byte = 0
            If left Then keys = CByte(keys Or &H1)
            If down Then keys = CByte(keys Or &H2)
            If up Then keys = CByte(keys Or &H4)
            If right Then keys = CByte(keys Or &H8)

            SyncLock _keyboardSync
                _virtualCursorKeys = keys
            End SyncLock
        End Sub

        ''' <summary>
        ''' Accepts only key codes 37..40. Each sets or clears one flag: 37 is left, 38 up, 39 right
        ''' and 40 down, matching SetVirtualCursorState. Any other code throws before the state is
        ''' touched.
        ''' </summary>
        Public Sub SetVirtualCursorKey(ByVal keyCode As Integer, ByVal pressed As Boolean)
            Dim flag As Byte

            Select Case keyCode
                Case 37
                    flag = &H1
                Case 40
                    flag = &H2
                Case 38
                    flag = &H4
                Case 39
                    flag = &H8
                Case Else
                    Throw New ArgumentOutOfRangeException("keyCode")
            End Select

            SyncLock _keyboardSync
                If pressed Then
                    _virtualCursorKeys = CByte(_virtualCursorKeys Or flag)
                Else
                    _virtualCursorKeys = CByte(_virtualCursorKeys And CByte(Not flag))
                End If
            End SyncLock

            If DiagnosticsEnabled Then
                TraceKeyboardEvent("VIRTUAL CURSOR VK=" & keyCode.ToString() & If(pressed, " DOWN", " UP"))
            End If
        End Sub

        ''' <summary>
        ''' Sets the key's bit back to 1, marking it released. Releasing a key that is already up
        ''' leaves the row unchanged.
        ''' </summary>
        Public Sub KeyUp(ByVal row As Integer, ByVal column As Integer)
            ValidateKey(row, column)
            Dim rowBefore As Byte
            Dim rowAfter As Byte

            SyncLock _keyboardSync
                rowBefore = _keyboardRows(row)
                _keyboardRows(row) = CByte(_keyboardRows(row) Or (1 << column))
                rowAfter = _keyboardRows(row)
            End SyncLock
            If DiagnosticsEnabled Then
                TraceSpaceEndToEnd("KEY UP row=" & row.ToString() & " col=" & column.ToString() & " ROW7=" & rowAfter.ToString("X2"))
                TraceKeyboardEvent("KEY UP row=" & row.ToString() & " col=" & column.ToString() & " BEFORE=" & rowBefore.ToString("X2") & " AFTER=" & rowAfter.ToString("X2"))
            End If
        End Sub

        ''' <summary>
        ''' The latched cursor copy is left as it is, so cursor presses still read through ReadPort
        ''' until UpdateTiming reaches a new frame.
        ''' </summary>
        Public Sub ReleaseAllKeys()
            SyncLock _keyboardSync
                For row = 0 To KeyboardRowCount - 1
                    _keyboardRows(row) = &H1F
                Next
                _virtualCursorKeys = 0
            End SyncLock
        End Sub

        ''' <summary>
        ''' Returns a copy taken under the lock, so callers get a consistent snapshot and cannot
        ''' change the live matrix.
        ''' </summary>
        Public Function GetKeyboardMatrix() As Byte()
            Dim result(KeyboardRowCount - 1) As Byte
            SyncLock _keyboardSync
                Array.Copy(_keyboardRows, result, KeyboardRowCount)
            End SyncLock
            Return result
        End Function

        Private Shared Sub ValidateKey(ByVal row As Integer, ByVal column As Integer)
            If row < 0 OrElse row >= KeyboardRowCount Then
                Throw New ArgumentOutOfRangeException("row")
            End If

            If column < 0 OrElse column >= KeyboardColumnCount Then
                Throw New ArgumentOutOfRangeException("column")
            End If
        End Sub

        ''' <summary>
        ''' One border change: the T-state of the write and the new 3-bit colour.
        ''' </summary>
        Private Structure BorderChange
            Public TState As Long
            Public Colour As Byte

            Public Sub New(ByVal t As Long, ByVal c As Byte)
                TState = t
                Colour = c
            End Sub
        End Structure

        ''' <summary>
        ''' One FE read as recorded by TraceUlaRead and printed by UlaReadTrace.
        ''' </summary>
        Private Structure UlaReadRecord
            Public TState As Long
            Public PC As UShort
            Public AF As UShort
            Public BC As UShort
            Public Port As UShort
            Public Value As Byte
            Public RawResult As Byte
            Public RowMask As Byte
            Public Row7 As Byte
            Public Scanline As Integer
            Public TStateInScanline As Integer
        End Structure

    End Class

End Namespace
