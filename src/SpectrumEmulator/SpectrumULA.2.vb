' Models the 48K ULA's timing, port #FE input and output, keyboard matrix and border history, all
' driven by an externally counted T-state total. UpdateTiming turns the CPU's absolute T-state
' into a position within the 69888-T-state frame and latches the virtual cursor keys once per
' frame; the contention, floating-bus and timing queries work from that frame position. ReadPort
' merges the keyboard rows selected by the port's high byte with the latched cursor keys and the
' EAR level. WritePort records each border transition with its T-state so that renderers can later
' ask which colour was in effect at any moment. Keyboard state and border history each have their
' own lock object, and the diagnostic traces are bounded StringBuilders.
Namespace SpectrumEmulator
Public Class SpectrumULA
    ''' <summary>
    ''' Eight rows of five keys. Each row byte uses bits 0..4, and a cleared bit means the key is
    ''' held.
    ''' </summary>
    Private Const KeyboardRowCount As Integer = 8
    Private Const KeyboardColumnCount As Integer = 5
    ''' <summary>
    ''' One 48K frame is 312 scanlines of 224 T-states, and 312 × 224 = 69888. UpdateTiming and the
    ''' floating bus reduce absolute T-states modulo this value.
    ''' </summary>
    Public Const FrameTStates As Integer = 69888
    Public Const TStatesPerScanline As Integer = 224
    Public Const ScanlineCount As Integer = 312
    ''' <summary>
    ''' The display begins after 64 scanlines (64 × 224 = 14336) and spans 192 lines, so
    ''' DisplayTStates = 192 × 224 = 43008 and DisplayActive ends just before 57344.
    ''' </summary>
    Public Const DisplayStartTState As Integer = 14336
    Public Const DisplayTStates As Integer = 43008
    'The ULA steals one T-state before the first displayed contention pattern
    'begins, making the contended window 14335..57246 inclusive.
    Public Const ContentionStartTState As Integer = 14335
    Public Const ContentionEndTState As Integer = 57244 + 2
    ''' <summary>
    ''' InterruptWindowActive is true while the frame T-state is below this count.
    ''' </summary>
    Public Const InterruptWindowTStates As Integer = 32

    'The 48K interrupt request is visible for 32 frame T-states after the frame
    'increment: frame T-states 0..31.
    Private _currentTState As Long
    ''' <summary>
    ''' Frame-relative position, always 0..69887, derived by UpdateTiming from _currentTState.
    ''' </summary>
    Private _currentFrameTState As Integer
    ''' <summary>
    ''' Active-low row bytes, where row r is selected by address line A(8+r). &amp;H1F means no key
    ''' in that row is pressed. The array is read and written only under _keyboardSync.
    ''' </summary>
    Private ReadOnly _keyboardRows(KeyboardRowCount - 1) As Byte
    Private ReadOnly _keyboardSync As New Object()
    ''' <summary>
    ''' Bit 0 is left, bit 1 down, bit 2 up and bit 3 right. ReadPort never reads this field
    ''' directly; it uses only the per-frame latched copy below.
    ''' </summary>
    Private _virtualCursorKeys As Byte
    Private _virtualCursorKeysLatched As Byte
    ''' <summary>
    ''' Frame number of the last latch. Starting at -1 guarantees that the first UpdateTiming call,
    ''' at frame 0, performs a latch.
    ''' </summary>
    Private _virtualCursorLatchFrame As Long = -1

    ''' <summary>
    ''' Three-bit colour from the last port write, with no timing attached. Time-dependent lookups
    ''' use _borderChanges instead.
    ''' </summary>
    Private _borderColour As Byte
    ''' <summary>
    ''' Colour in effect before the oldest entry still active in _borderChanges. It is returned when
    ''' a lookup falls before every retained change.
    ''' </summary>
    Private _borderHistoryBaseColour As Byte
    Private _earOutput As Boolean
    Private _micOutput As Boolean
    ''' <summary>
    ''' Border transitions recorded by WritePort under _borderChangesSync. Entries before
    ''' _borderHistoryStartIndex are retired history awaiting compaction. The binary searches assume
    ''' entries are appended in nondecreasing T-state order.
    ''' </summary>
    Private ReadOnly _borderChanges As New List(Of BorderChange)
    Private ReadOnly _borderChangesSync As New Object()
    Private _borderHistoryStartIndex As Integer
    ''' <summary>
    ''' Maximum number of active entries. Once it is reached, each new change retires the oldest
    ''' one.
    ''' </summary>
    Private Const BorderChangeHistoryLimit As Integer = 100000

    ''' <summary>
    ''' One recorded transition: the absolute T-state of the write and the new three-bit colour.
    ''' </summary>
    Private Structure BorderChange
        Public TState As Long
        Public Colour As Byte

        Public Sub New(t As Long, c As Byte)
            TState = t
            Colour = c
        End Sub
    End Structure
    ''' <summary>
    ''' Tape consulted by ReadPort for the EAR level of TZX images; Reset also resets it.
    ''' </summary>
    Private ReadOnly _tape As New SpectrumTape

#Region "Diagnostics"
    ''' <summary>
    ''' Gets the screen address of the pixel byte that holds the given co-ordinates.<br/>
    ''' The screen address ranges from #4000 to #57FF.<br/>
    ''' ==See Also==<br/>
    ''' <see cref="GetScreenByteAddress"/>
    ''' </summary>
    ''' <param name="x">Is a Zero-Based X co-ordinate from 0 to 255</param>
    ''' <param name="y">Is a Zero-Based Y co-ordinate from 0 to 191</param>
    ''' <returns>An UInt16 containing a Screen Address between #4000 and #57FF - This is a TRUE screen address not zero based</returns>
    ''' <exception cref="ArgumentOutOfRangeException"></exception>
    Public Shared Function GetScreenAddress(x As Integer, y As Integer) As UShort

        If x < 0 OrElse x > 255 Then
            Throw New ArgumentOutOfRangeException(NameOf(x))
        End If

        If y < 0 OrElse y > 191 Then
            Throw New ArgumentOutOfRangeException(NameOf(y))
        End If

        ' The screen uses an interleaved layout. Bits 6..7 of y pick the screen third (× &H800),
        ' bits 0..2 the pixel row within a character (× &H100), bits 3..5 the character row (×
        ' 32), and x \ 8 gives the byte column. Example: x=17, y=65 gives &H4000 + &H800 + &H100 +
        ' 0 + 2 = &H4902.
        Return CUShort(
        &H4000 Or
        ((y And &HC0) << 5) Or
        ((y And &H7) << 8) Or
        ((y And &H38) << 2) Or
        ((x >> 3) And &H1F))

    End Function


    ''' <summary>
    ''' Gets the screen address of the given byte column on the given scanline.
    ''' The scanline ranges from 0 to 191, and the screen address ranges from #4000 to #57FF.
    ''' </summary>
    ''' <param name="byteColumn">Is a zero based byte column</param>
    ''' <param name="y">Is a ZERO-BASED Y co-ordinate from 0 to 191</param>
    ''' <returns>An UInt16 containing a Screen Address between #4000 and #57FF - This is a TRUE screen address not zero based</returns>
    ''' <exception cref="ArgumentOutOfRangeException"></exception>
    Public Shared Function GetScreenByteAddress(byteColumn As Integer, y As Integer) As UShort

        If byteColumn < 0 OrElse byteColumn > 31 Then
            Throw New ArgumentOutOfRangeException(NameOf(byteColumn))
        End If

        If y < 0 OrElse y > 191 Then
            Throw New ArgumentOutOfRangeException(NameOf(y))
        End If

        ' Same interleave as GetScreenAddress, but the column arrives already in bytes, 0..31.
        ' GetFloatingBusValue uses this for its pixel fetches.
        Return CUShort(
        &H4000 Or
        ((y And &HC0) << 5) Or
        ((y And &H7) << 8) Or
        ((y And &H38) << 2) Or
        byteColumn)

    End Function

    ''' <summary>
    ''' Returns the address of the Attribute Byte for the given co-ordinates.<br/>
    ''' The Address ranges from &amp;H5800 to &amp;H5AFF.
    ''' </summary>
    ''' <param name="x">The zero based X position 0 to 255</param>
    ''' <param name="y">ZERO BASED Y position 0 to 191</param>
    ''' <exception cref="ArgumentOutOfRangeException"></exception>
    Public Shared Function GetAttributeAddress(x As Integer, y As Integer) As UShort

        If x < 0 OrElse x > 255 Then
            Throw New ArgumentOutOfRangeException(NameOf(x))
        End If

        If y < 0 OrElse y > 191 Then
            Throw New ArgumentOutOfRangeException(NameOf(y))
        End If

        ' Attributes are linear, with 32 bytes per character row. Example: x=17, y=65 gives &H5800
        ' + 8 × 32 + 2 = &H5902.
        Return CUShort(
        &H5800 +
        ((y \ 8) * 32) +
        (x \ 8))
    End Function
    Public Property DiagnosticsEnabled As Boolean
    ''' <summary>
    ''' Each ReadPort call with diagnostics enabled adds a line here. TraceKeyboard keeps the text
    ''' near 24000 characters by dropping the oldest lines.
    ''' </summary>
    Private ReadOnly _keyboardTrace As New Text.StringBuilder()
    ' The event trace keeps roughly the newest 4 000 characters; the oldest
    ' line is discarded once the limit is reached.
    Private ReadOnly _keyboardEventTrace As New Text.StringBuilder()
    Private Const KeyboardTraceLimit = 24000
    Private Const KeyboardEventTraceLimit = 4000
    ''' <summary>
    ''' Unlike the keyboard traces, this one stops accepting text at its limit instead of dropping
    ''' old lines.
    ''' </summary>
    Private ReadOnly _spaceEndToEndTrace As New Text.StringBuilder()
    Const SpaceEndToEndTraceLimit = 24000
    Private ReadOnly _tapeBorderTrace As New Text.StringBuilder()
    Private Const TapeBorderTraceLimit = 60000
    'Trace every ULA border-port output together with its absolute T-state and
    'frame position.
    Private ReadOnly _tapeBorderTimingTrace As New Text.StringBuilder()
    Private Const TapeBorderTimingTraceLimit = 24000
    ''' <summary>
    ''' -1 means no border change has been timed yet, so the first timing line shows "-" as its
    ''' delta.
    ''' </summary>
    Private _lastTapeBorderTimingTState As Long = -1
    Private _tapeBorderTimingEventCount As Integer
    Private ReadOnly _fePortDiagnosticTrace As New Text.StringBuilder()
    Private Const FePortDiagnosticTraceLimit = 30000
    ''' <summary>
    ''' These fields hold values captured by the latest diagnostic ReadPort, and TraceUlaRead and
    ''' TraceFePortDiagnostic reuse them. The defaults match a read with no key pressed: raw
    ''' &amp;H1F, returned &amp;H1F OR &amp;HA0.
    ''' </summary>
    Private _lastFeRawResult As Byte = &H1F
    Private _lastFeReturnedValue As Byte = &HA0
    Private _lastFeSelectedRows As String = ""
    Private _lastFeRow7 As Byte = &H1F
    ''' <summary>
    ''' Snapshot of one port #FE read. TraceUlaRead fills it partly from the CPU values it is given
    ''' and partly from the last diagnostic ReadPort.
    ''' </summary>
    Private Structure UlaReadRecord
        Dim TState As Long
        Dim PC As UInt16
        Dim AF As UInt16
        Dim BC As UInt16
        Dim Port As UInt16
        Dim Value As Byte
        Dim RawResult As Byte
        Dim RowMask As Byte
        Dim Row7 As Byte
        Dim Scanline As Integer
        Dim TStateInScanline As Integer
    End Structure
    Private Const UlaReadTraceCapacity As Integer = 512
    ' Circular buffer of the most recent ULA reads collected during one trace.
    Private ReadOnly _ulaReadRecords(UlaReadTraceCapacity - 1) As UlaReadRecord
    ''' <summary>
    ''' Index of the slot to overwrite next. Together with _ulaReadTraceCount, which is capped at
    ''' the capacity, it locates the oldest record.
    ''' </summary>
    Private _ulaReadTraceNext As Integer
    Private _ulaReadTraceCount As Integer

    'The bounded space-key end-to-end trace.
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

    ''' <summary>
    ''' Recent ULA reads on port #FE with the T-state, Program Counter, registers, returned value, raw keyboard nibble, and matrix state.
    ''' </summary>
    Public ReadOnly Property UlaReadTrace As String
        Get
            Dim sb As New Text.StringBuilder()
            Dim count = _ulaReadTraceCount
            ' The oldest record lies count slots behind the next slot, wrapped around. Example:
            ' next = 3 and count = 512 give first = 3, so the listing runs from slot 3 round to
            ' slot 2. Next = 10 and count = 10 give first = 0.
            Dim first = (_ulaReadTraceNext - count + UlaReadTraceCapacity) Mod UlaReadTraceCapacity
            sb.AppendLine($"Recent ULA FE reads ({count})")
            sb.AppendLine("T-state       PC    AF    BC    PORT  VALUE RAW  ROWS ROW7  LINE POS")
            For offset = 0 To count - 1
                Dim record = _ulaReadRecords((first + offset) Mod UlaReadTraceCapacity)
                sb.Append(record.TState.ToString("N0").PadLeft(12)).Append(" ")
                sb.Append(record.PC.ToString("X4")).Append(" ")
                sb.Append(record.AF.ToString("X4")).Append(" ")
                sb.Append(record.BC.ToString("X4")).Append(" ")
                sb.Append(record.Port.ToString("X4")).Append(" ")
                sb.Append(record.Value.ToString("X2")).Append(" ")
                sb.Append(record.RawResult.ToString("X2")).Append(" ")
                sb.Append(record.RowMask.ToString("X2")).Append(" ")
                sb.Append(record.Row7.ToString("X2")).Append(" ")
                ' Scanline here is the raw frame line, 0..311, unlike CurrentScanline, which
                ' reports -1 for the first eight lines.
                sb.Append(record.Scanline.ToString("000")).Append(" ")
                sb.Append(record.TStateInScanline.ToString("000"))
                sb.AppendLine()
            Next
            Return sb.ToString()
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
    ''' Also resets the delta base and the event counter, so the next timed border change is
    ''' numbered 0001 and shows no delta.
    ''' </summary>
    Public Sub ClearTapeBorderTimingTrace()
        _tapeBorderTimingTrace.Clear()
        _lastTapeBorderTimingTState = -1
        _tapeBorderTimingEventCount = 0
    End Sub

    ' Clear the bounded ULA-to-matrix trace before capturing a space-key
    ' reproduction, so the text contains only the events being examined.
    Public Sub ClearSpaceEndToEndTrace()
        _spaceEndToEndTrace.Clear()
    End Sub

    ' Append one compact diagnostic line to the space-key trace. The bounded trace
    ' ignores further writes so repeated scanning cannot consume unbounded memory.
    Private Sub TraceSpaceEndToEnd(text As String)
        ' The limit is checked before appending, so the final line may carry the text a little
        ' past 24000 characters.
        If _spaceEndToEndTrace.Length < SpaceEndToEndTraceLimit Then
            _spaceEndToEndTrace.AppendLine(DateTime.Now.ToString("HH:mm:ss.fff") & " " & text)
        End If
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
    ''' Clears all diagnostic text and empties the ULA read ring buffer by zeroing its count and
    ''' position. The _lastFe* values are kept.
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

    Private Sub TraceKeyboard(text As String)
        ' Retain a bounded diagnostic history by discarding the oldest complete
        ' line before appending new data.
        If _keyboardTrace.Length >= KeyboardTraceLimit Then
            ' Only one line is dropped per call, so the builder stays near the limit rather than
            ' strictly below it. A builder that contains no newline at all is emptied.
            Dim content As String = _keyboardTrace.ToString()
            Dim lineEnd As Integer = content.IndexOf(Environment.NewLine, StringComparison.Ordinal)
            If lineEnd >= 0 Then
                _keyboardTrace.Remove(0, lineEnd + Environment.NewLine.Length)
            Else
                _keyboardTrace.Clear()
            End If
        End If

        _keyboardTrace.AppendLine(DateTime.Now.ToString("HH:mm:ss.fff") & " " & text)
    End Sub

    Private Sub TraceKeyboardEvent(text As String)
        ' This trace is used for regressions; the oldest line is therefore
        ' discarded instead of the newest line being retained.
        If _keyboardEventTrace.Length >= KeyboardEventTraceLimit Then
            ' Same trimming as TraceKeyboard, using the smaller 4000-character limit.
            Dim content As String = _keyboardEventTrace.ToString()
            Dim lineEnd As Integer = content.IndexOf(Environment.NewLine, StringComparison.Ordinal)
            If lineEnd >= 0 Then
                _keyboardEventTrace.Remove(0, lineEnd + Environment.NewLine.Length)
            Else
                _keyboardEventTrace.Clear()
            End If
        End If

        _keyboardEventTrace.AppendLine(DateTime.Now.ToString("HH:mm:ss.fff") & " " & text)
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
            Dim scanline As Integer = _currentFrameTState \ TStatesPerScanline

            Return If(scanline < 8, -1, scanline)
        End Get
    End Property

    Public ReadOnly Property TStateInScanline As Integer
        Get
            ' Position within the 224-T-state line, 0..223.
            Return _currentFrameTState Mod TStatesPerScanline
        End Get
    End Property

    Public ReadOnly Property DisplayActive As Boolean
        Get
            ' 57344 = DisplayStartTState + DisplayTStates, so the range is half-open.
            Return _currentFrameTState >= DisplayStartTState AndAlso _currentFrameTState < 57344
        End Get
    End Property

    Public ReadOnly Property ContentionActive As Boolean
        Get
            ' Inclusive at both ends, 14335..57246. It is not limited to the 128 contended
            ' T-states of each line; GetContentionDelay applies that finer rule.
            Return _currentFrameTState >= ContentionStartTState AndAlso _currentFrameTState <= ContentionEndTState
        End Get
    End Property

    Public ReadOnly Property InterruptWindowActive As Boolean
        Get
            Return _currentFrameTState < InterruptWindowTStates
        End Get
    End Property

    ''' <summary>
    ''' Synchronizes the ULA clock with an externally counted total T-state
    ''' value. T=0 marks the start of the maskable interrupt request period.
    ''' </summary>
    Public Sub UpdateTiming(totalTStates As Long)

        ' Negative counts are clamped so the modulo below never yields a negative frame position.
        If totalTStates < 0 Then
            totalTStates = 0
        End If

        _currentTState = totalTStates
        ' Example: 139876 total T-states is frame 2, because 139876 - 2 × 69888 leaves frame
        ' T-state 100.
        _currentFrameTState = CInt(totalTStates Mod FrameTStates)
        ' Refresh the latched cursor inputs once per frame so held cursor keys remain
        ' stable throughout that frame.
        Dim frameNumber As Long = totalTStates \ FrameTStates
        ' The lock is taken only when the frame changes. A cursor key pressed mid-frame therefore
        ' reaches ReadPort only after the next frame boundary.
        If frameNumber <> _virtualCursorLatchFrame Then
            SyncLock _keyboardSync
                _virtualCursorKeysLatched = _virtualCursorKeys
                _virtualCursorLatchFrame = frameNumber
            End SyncLock
        End If
    End Sub
    Public Function GetContentionWindowDiagnostic() As String
        ' This is the delay each of the eight T-states of a contended group should give, starting
        ' at the window's first T-state.
        Const ExpectedPattern = "6,5,4,3,2,1,0,0"
        Dim sb As New Text.StringBuilder()
        Dim mismatches As Integer
        Dim expected() As Integer
        Dim attributeWindowEnd As Integer
        Dim freeTStateAfterWindow As Integer

        expected = {6, 5, 4, 3, 2, 1, 0, 0}

        sb.AppendLine("=== ULA 48K CONTENTION WINDOW ===")
        sb.AppendLine("Frame T-states:    " & FrameTStates.ToString())
        sb.AppendLine("Display start:     " & DisplayStartTState.ToString())
        sb.AppendLine("Display end:       " & (DisplayStartTState + DisplayTStates - 1).ToString())
        sb.AppendLine("Contention start:  " & ContentionStartTState.ToString())
        sb.AppendLine("Contention end:    " & ContentionEndTState.ToString())
        sb.AppendLine("Pattern:           " & ExpectedPattern)
        sb.AppendLine()

        Dim screenLine As Integer = 0
        Do While screenLine <= 191
            ' Each displayed line's window starts one scanline (224 T-states) after the previous
            ' one. Only its first eight T-states are checked, because the pattern repeats every
            ' eight.
            Dim windowStart As Integer = ContentionStartTState + screenLine * TStatesPerScanline
            Dim cycle As Integer = 0
            Do While cycle <= 7
                If GetContentionDelay(windowStart + cycle) <> expected(cycle) Then
                    mismatches += 1
                End If
                cycle += 1
            Loop

            If screenLine < 2 OrElse screenLine >= 190 Then
                sb.AppendLine(String.Format(
                Globalization.CultureInfo.InvariantCulture,
                "Line {0:000}: T{1}..T{2}, pattern {3},{4},{5},{6},{7},{8},{9},{10}",
                screenLine,
                windowStart,
                windowStart + 127,
                GetContentionDelay(windowStart),
                GetContentionDelay(windowStart + 1),
                GetContentionDelay(windowStart + 2),
                GetContentionDelay(windowStart + 3),
                GetContentionDelay(windowStart + 4),
                GetContentionDelay(windowStart + 5),
                GetContentionDelay(windowStart + 6),
                GetContentionDelay(windowStart + 7)))
            End If
            screenLine += 1
        Loop
        attributeWindowEnd = ContentionStartTState + 128
        ' 57246 + 1 = 57247, the first T-state after the last contended one.
        freeTStateAfterWindow = ContentionEndTState + 1

        sb.AppendLine()
        sb.AppendLine("First free T-state after first window: " & attributeWindowEnd.ToString())
        sb.AppendLine("First free T-state after final window: " & freeTStateAfterWindow.ToString())
        sb.AppendLine("Pattern mismatches across 192 lines: " & mismatches.ToString())
        sb.AppendLine("Boundary probes: T14334=" & GetContentionDelay(14334).ToString() & " T14335=" & GetContentionDelay(14335).ToString() & " T14342=" & GetContentionDelay(14342).ToString() & " T14343=" & GetContentionDelay(14343).ToString() & " T57246=" & GetContentionDelay(57246).ToString() & " T57247=" & GetContentionDelay(57247).ToString())

        Return sb.ToString().TrimEnd()
    End Function

    ''' <summary>
    ''' Returns the value seen on the floating bus at the given frame T-state:
    ''' #FF outside the ULA's display fetches, otherwise the pixel byte or
    ''' attribute byte being fetched at that moment.
    ''' </summary>
    Public Shared Function GetFloatingBusValue(machine As SpectrumMachine, frameTState As Integer) As Byte
        If machine Is Nothing Then
            Throw New ArgumentNullException(NameOf(machine))
        End If
        ' Mod keeps absolute counts in range. A negative input stays negative, falls under the
        ' next check and returns &HFF.
        Dim floatingBusFrameTState = frameTState Mod FrameTStates
        ' Display fetches are modelled as starting three T-states after ContentionStartTState, at
        ' frame T-state 14338.
        If floatingBusFrameTState < 14338 Then Return &HFF
        Dim displayTState = floatingBusFrameTState - 14338
        Dim line = displayTState \ TStatesPerScanline
        If line < 0 OrElse line >= 192 Then Return &HFF
        Dim lineTState = displayTState Mod TStatesPerScanline
        If lineTState < 0 OrElse lineTState >= 128 Then Return &HFF
        ' Within each eight-T-state group, phases 0..3 fetch pixel, attribute, pixel, attribute
        ' for two adjacent columns, and phases 4..7 leave the bus idle. Example: 14338 reads
        ' &H4000, 14339 reads &H5800, 14340 reads &H4001, 14342 returns &HFF and 14346 reads
        ' column 2.
        Dim phase = lineTState Mod 8
        If phase >= 4 Then Return &HFF
        Dim column = ((lineTState \ 8) * 2) + (phase \ 2)
        If column < 0 OrElse column > 31 Then Return &HFF
        ' Even phases return the pixel byte and odd phases the attribute. GetAttributeAddress
        ' takes a pixel x, so the byte column is multiplied by 8.
        Return If((phase And 1) = 0, machine.ReadScreenMemory(GetScreenByteAddress(column, line)), machine.ReadScreenMemory(GetAttributeAddress(column * 8, line)))
    End Function

    Public Function GetContentionDelay(frameTState As Integer) As Integer
        Dim contentionEnd As Integer = ContentionEndTState

        ' T-states outside 14335..57246 are uncontended.
        If frameTState < ContentionStartTState OrElse frameTState > contentionEnd Then Return 0

        ' Offset within the current line's window, measured from 14335. Only the first 128
        ' T-states of each line are contended.
        Dim screenLineTState As Integer = (frameTState - ContentionStartTState) Mod TStatesPerScanline

        If screenLineTState >= 128 Then
            Return 0
        End If

        ' The contention window starts one T-state before the first display
        ' window; each eight-T-state group repeats the 6,5,4,3,2,1,0,0 pattern.
        Select Case screenLineTState Mod 8
            ' Example: 14335 is offset 0 and gives 6. 14341 is offset 6 and gives 0. 14343 is
            ' offset 8, starting the next group, and gives 6. 14463 is offset 128 and gives 0.
            Case 0
                Return 6
            Case 1
                Return 5
            Case 2
                Return 4
            Case 3
                Return 3
            Case 4
                Return 2
            Case 5
                Return 1
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Applies ULA contention to common I/O T-state patterns.
    ''' </summary>
    Public Function GetIOContentionDelay(
    port As UShort,
    frameTState As Long) As Integer

        ' Ports whose high byte is &H40..&H7F fall in the contended address range, so the ULA
        ' delays them like memory accesses.
        Dim highByte = (port >> 8) And &HFF
        Dim isContendedPage = highByte >= &H40 AndAlso highByte <= &H7F
        ' The delay is accumulated step by step: each step moves the position on by the wait it
        ' just incurred plus one T-state.
        Dim pixelTState = frameTState Mod 69888L
        Dim totalDelay = 0

        If (port And 1) = 0 Then
            If isContendedPage Then
                ' Contended high byte with A0 reset: C:C
                Dim delay = GetContentionDelay(CInt(pixelTState))
                totalDelay += delay
                ' The next check happens after this step's wait plus one T-state. Example: port
                ' &H40FE at 14335 waits 6, moves to 14342 and adds 0 there, for a total of 6.
                pixelTState += delay + 1

                delay = GetContentionDelay(CInt(pixelTState))
                totalDelay += delay
            Else
                ' Uncontended high byte with A0 reset: N:C
                pixelTState += 1
                ' The first T-state is uncontended, so only the position one T-state later is
                ' checked.
                totalDelay += GetContentionDelay(CInt(pixelTState))
            End If
        Else
            If isContendedPage Then
                ' Contended high byte with A0 set: C:C:C:C
                For i = 1 To 4
                    ' Four contended checks are chained the same way. An uncontended high byte
                    ' with A0 set falls through all branches and returns 0.
                    Dim delay = GetContentionDelay(CInt(pixelTState))
                    totalDelay += delay
                    pixelTState += delay + 1
                Next
            End If
        End If

        Return totalDelay

    End Function
    Public Function GetTimingSummary() As String

        ' One-line snapshot of the timing state, with the Boolean states printed as 0 or 1.
        Return String.Format(
        Globalization.CultureInfo.InvariantCulture,
        "T={0} FRAME-T={1} LINE={2} LINE-T={3} DISPLAY={4} CONTENTION={5} INT-WINDOW={6}",
        _currentTState,
        _currentFrameTState,
        CurrentScanline,
        TStateInScanline,
        If(DisplayActive, 1, 0),
        If(ContentionActive, 1, 0),
        If(InterruptWindowActive, 1, 0))

    End Function
#End Region
    Public ReadOnly Property BorderColour As Byte
        Get
            Return _borderColour
        End Get
    End Property

    Public ReadOnly Property EarOutput As Boolean
        Get
            Return _earOutput
        End Get
    End Property

    Public ReadOnly Property MicOutput As Boolean
        Get
            Return _micOutput
        End Get
    End Property

    Public ReadOnly Property BeeperOutputState As Byte
        Get
            ' Bits keep their positions in the port value: MIC as 8 (bit 3) and EAR as 16 (bit 4).
            Return CByte((If(_micOutput, 8, 0) Or If(_earOutput, 16, 0)))
        End Get
    End Property

    Public ReadOnly Property Tape As SpectrumTape
        Get
            Return _tape
        End Get
    End Property

    Public Sub New()

        ' The constructor relies on Reset to put every field into its power-on state.
        Reset()

    End Sub

    Public Sub Reset()

        _borderColour = 0
        _borderHistoryBaseColour = 0
        ' UpdateTiming(0) latches frame 0, but the keyboard block below sets the latch frame back
        ' to -1, so the next UpdateTiming call latches afresh.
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
            For row = 0 To KeyboardRowCount - 1
                ' &H1F means all five keys are released, because rows are active-low.
                _keyboardRows(row) = &H1F
            Next
            _virtualCursorKeys = 0
            _virtualCursorKeysLatched = 0
            _virtualCursorLatchFrame = -1
        End SyncLock
        ' Only the keyboard trace is cleared here; the other diagnostic text survives a reset.
        _keyboardTrace.Clear()


    End Sub

    Public Function ReadPort(port As UInt16) As Byte
        ' Without a T-state argument, the TZX EAR level is sampled at T-state 0.
        Return ReadPort(port, 0L, DiagnosticsEnabled)
    End Function

    Public Function ReadPort(port As UInt16, tState As Long) As Byte
        Return ReadPort(port, tState, DiagnosticsEnabled)
    End Function

    Public Function ReadPort(port As UInt16, tState As Long, diagnosticsEnabled As Boolean) As Byte

        ' Only even ports reach the ULA; odd ports read as &HFF.
        If (port And &H1) <> 0 Then
            Return &HFF
        End If


        Dim result As Byte = &H1F   ' Inverted outputs, so 0 = pressed
        Dim selectedRows As String = Nothing
        Dim row7 As Byte = &H1F

        SyncLock _keyboardSync
            ' Row 7 is captured for diagnostics even when the port does not select it.
            row7 = _keyboardRows(7)

            For row = 0 To KeyboardRowCount - 1 ' Each row is selected independently by clearing its address bit.
                ' Row r is selected when address line A(8+r) is low. Example: port &H7FFE clears
                ' only A15 and selects row 7. Port &H00FE selects all eight rows and ANDs them
                ' together, so a held key in any row clears its bit.
                Dim rowSelectMask As Integer = 1 << (row + 8)

                If (port And rowSelectMask) = 0 Then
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

            ' Held virtual cursor keys, latched at the start of the frame, pull
            ' down bits of the keyboard rows selected by the port address.
            If (_virtualCursorKeysLatched And &HF) <> 0 Then
                ' Any held cursor key presses bit 0 when A8 is reset.
                If (port And &H100) = 0 Then result = result And &HFE
                ' Left uses bit 4 on A11; down, up and right use bits 4, 3 and 2 on A12.
                If (_virtualCursorKeysLatched And 1) <> 0 AndAlso (port And &H800) = 0 Then
                    result = result And &HEF
                End If
                ' Example: with up held and port &HEFFE, A12 is low, so bit 3 is cleared. Port
                ' &HFEFE instead clears only bit 0.
                If (_virtualCursorKeysLatched And 2) <> 0 AndAlso (port And &H1000) = 0 Then
                    result = result And &HEF
                End If
                If (_virtualCursorKeysLatched And 4) <> 0 AndAlso (port And &H1000) = 0 Then
                    result = result And &HF7
                End If
                If (_virtualCursorKeysLatched And 8) <> 0 AndAlso (port And &H1000) = 0 Then
                    result = result And &HFB
                End If
            End If
        End SyncLock


        ' Bits 7 and 5 always read as 1. Bit 6 is 0 at this point and is set below from the EAR
        ' level.
        Dim returned As Byte = CByte(result Or &HA0)

        ' Bit 6 driven by the EAR output feeds back as visible in port #FE
        Dim ear = _earOutput
        ' For TZX images the tape level is ORed with the EAR output, so either one sets bit 6.
        If _tape.IsTzx Then ear = ear OrElse _tape.TapeGetEarLevel(tState)
        If ear Then returned = returned Or &H40


        If diagnosticsEnabled Then
            ' These copies are refreshed only by reads made with diagnostics enabled. TraceUlaRead
            ' and TraceFePortDiagnostic then report them.
            _lastFeRawResult = result
            _lastFeReturnedValue = returned
            _lastFeSelectedRows = If(selectedRows, "")
            _lastFeRow7 = row7
            ' Port &H7FFE selects the row containing the space key, which is why it feeds the
            ' space-key trace.
            If port = &H7FFE Then
                TraceSpaceEndToEnd("ULA-IN PORT=7FFE ROW7=" & row7.ToString("X2") & " RESULT=" & returned.ToString("X2") & " SELECTED=" & If(selectedRows Is Nothing, "none", selectedRows))
            End If
            TraceKeyboard("READ PORT=" & port.ToString("X4") & " SELECTED=" & If(selectedRows Is Nothing, "none", selectedRows) & " RESULT=" & returned.ToString("X2"))
        End If

        Return returned
    End Function

    ' Record only reads of the ULA port (A0 reset).
    Public Sub TraceUlaRead(tState As Long, pc As UInt16, cpuAf As UInt16, bc As UInt16, port As UInt16, value As Byte)
        If (port And &H1) <> 0 Then Return
        ' RowMask inverts the port's high byte so that each selected row shows as a set bit. Port
        ' &H7FFE gives &H80.
        Dim frameTState = CInt(tState Mod FrameTStates)
        Dim record As New UlaReadRecord With {.TState = tState, .PC = pc, .AF = cpuAf, .BC = bc, .Port = port, .Value = value, .RawResult = _lastFeRawResult, .RowMask = CByte((Not (port >> 8)) And &HFF), .Row7 = _lastFeRow7, .Scanline = frameTState \ TStatesPerScanline, .TStateInScanline = frameTState Mod TStatesPerScanline}
        ' Overwrite the oldest entry when the circular buffer is full.
        _ulaReadRecords(_ulaReadTraceNext) = record
        ' The index wraps from 511 back to 0.
        _ulaReadTraceNext = (_ulaReadTraceNext + 1) Mod UlaReadTraceCapacity
        ' The count stops at 512; after that, each call overwrites the oldest record.
        If _ulaReadTraceCount < UlaReadTraceCapacity Then _ulaReadTraceCount += 1
    End Sub

    Public Sub TraceFePortDiagnostic(tState As Long, pc As UInt16, cpuAf As UInt16, value As Byte)

        ' Unlike TraceUlaRead, this requires DiagnosticsEnabled, and it stops appending once its
        ' limit is reached.
        If DiagnosticsEnabled AndAlso _fePortDiagnosticTrace.Length < FePortDiagnosticTraceLimit Then
            _fePortDiagnosticTrace.AppendLine("ULA-FE T=" & tState.ToString("N0") &
            " PC=" & pc.ToString("X4") &
            " CPU-A=" & CInt(cpuAf >> 8).ToString("X2") &
            " CPU-F=" & CInt(cpuAf And &HFFUS).ToString("X2") &
            " RAW=" & _lastFeRawResult.ToString("X2") &
            " RETURN=" & value.ToString("X2") &
            " LASTRETURN=" & _lastFeReturnedValue.ToString("X2") &
            " ROW7=" & _lastFeRow7.ToString("X2") &
            " SELECTED=" & If(_lastFeSelectedRows.Length = 0, "none", _lastFeSelectedRows) &
            " EAR=" & If((value And &H40) <> 0, "1", "0") &
            " KBDLOW=" & (value And &H1F).ToString("X2"))
        End If

    End Sub

    Public Sub WritePort(port As UInt16, value As Byte)
        ' Without a T-state argument, any border change is recorded at T-state 0.
        WritePort(port, value, 0L)
    End Sub

    Public Sub WritePort(port As UInt16, value As Byte, tState As Long)

        ' Only even ports are decoded. Bits 0..2 set the border, bit 3 MIC and bit 4 EAR.
        If (port And &H1) = 0 Then
            Dim oldBorderColour = _borderColour
            Dim newBorderColour = CByte(value And 7)

            ' Writes that leave the colour unchanged add no history entry, so the list holds
            ' transitions only.
            If newBorderColour <> oldBorderColour Then
                _borderColour = newBorderColour
                SyncLock _borderChangesSync
                    ' Active entries run from _borderHistoryStartIndex to the end. Once 100000 are
                    ' active, the oldest is retired before the new one is added.
                    If _borderChanges.Count - _borderHistoryStartIndex >= BorderChangeHistoryLimit Then
                        ' Preserve a lookup base before the queue is compacted.
                        _borderHistoryBaseColour = _borderChanges(_borderHistoryStartIndex).Colour
                        _borderHistoryStartIndex += 1
                        ' Compact at a fixed amortised cost so that even a maximum
                        ' one-frame burst of border changes cannot exhaust memory.
                        If _borderHistoryStartIndex >= BorderChangeHistoryLimit AndAlso
                           _borderHistoryStartIndex * 2 >= _borderChanges.Count Then
                            _borderChanges.RemoveRange(0, _borderHistoryStartIndex)
                            _borderHistoryStartIndex = 0
                        End If
                    End If
                    _borderChanges.Add(New BorderChange(tState, newBorderColour))
                End SyncLock
                If DiagnosticsEnabled AndAlso _tape.IsLoaded AndAlso _tapeBorderTimingTrace.Length < TapeBorderTimingTraceLimit Then
                    ' The delta is measured from the previous traced border change, so it spans
                    ' any changes made while tracing was off.
                    Dim deltaText = If(_lastTapeBorderTimingTState < 0, "-", (tState - _lastTapeBorderTimingTState).ToString("N0"))
                    ' Frame, line and position are derived from the absolute T-state in the same
                    ' way as in UpdateTiming.
                    Dim timingFrameTState = tState Mod FrameTStates
                    Dim timingLine = timingFrameTState \ TStatesPerScanline
                    Dim timingPosition = timingFrameTState Mod TStatesPerScanline
                    _tapeBorderTimingEventCount += 1
                    _tapeBorderTimingTrace.AppendLine("BORDER-TIMING N=" & _tapeBorderTimingEventCount.ToString("0000") &
                                                      " T=" & tState.ToString("N0") &
                                                      " DELTA=" & deltaText &
                                                      " COLOUR=" & newBorderColour.ToString() &
                                                      " OLD=" & oldBorderColour.ToString() &
                                                      " FRAME=" & timingFrameTState.ToString("00000") &
                                                      " LINE=" & timingLine.ToString("000") &
                                                      " POS=" & timingPosition.ToString("000"))
                    _lastTapeBorderTimingTState = tState
                End If
            End If

            ' MIC follows every even-port write, whether or not the border changed.
            _micOutput = (value And &H8) <> 0

            If DiagnosticsEnabled AndAlso _tape.IsLoaded AndAlso _tapeBorderTrace.Length < TapeBorderTraceLimit Then
                _tapeBorderTrace.AppendLine(
            "ULA-BORDER-OUT PORT=" & port.ToString("X4") &
            " T=" & tState.ToString("N0") &
            " VALUE=" & value.ToString("X2") &
            " BORDER=" & _borderColour.ToString() &
            " OLD=" & oldBorderColour.ToString() &
            " EAROUT=" & If((value And &H10) <> 0, "1", "0") &
            " MIC=" & If((value And &H8) <> 0, "1", "0"))
            End If

            ' Any nonzero bit 4 converts to True.
            Dim newear As Boolean = value And &H10
            _earOutput = newear

        End If
    End Sub

    ''' <summary>
    ''' Returns the colour in effect at an absolute T-state: that of the latest retained change at
    ''' or before it, or else the base colour.
    ''' </summary>
    Public Function GetBorderColourAt(tState As Long) As Byte
        SyncLock _borderChangesSync
            Dim first = _borderHistoryStartIndex
            Dim last = _borderChanges.Count - 1
            If first > last Then Return _borderHistoryBaseColour
            ' Search only the active suffix; the removed prefix is represented by
            ' _borderHistoryBaseColour.
            ' Find the last entry with TState <= requested TState.
            Dim lo = first
            Dim hi = last
            Dim result = -1

            While lo <= hi
                ' The binary search keeps the last index whose T-state is not later than the
                ' request. Example: with changes at 100, 200 and 300, a request for 250 ends with
                ' result pointing at 200.
                Dim mid = lo + (hi - lo) \ 2

                If _borderChanges(mid).TState <= tState Then
                    result = mid
                    lo = mid + 1
                Else
                    hi = mid - 1
                End If
            End While

            ' result stays -1 when every retained change is later than tState, and the code falls
            ' through to the base colour.
            If result >= first Then Return _borderChanges(result).Colour
        End SyncLock

        Return _borderHistoryBaseColour

    End Function

    ''' <summary>
    ''' Computes one effective border colour for each horizontal screen pixel
    ''' from consecutive T-states which are two pixels wide. This preserves
    ''' changes which occur in the middle of a scanline.
    ''' </summary>
    Public Function GetBorderColoursForScanline(firstPixelTState As Long, pixelCount As Integer) As Byte()
        ' A zero or negative count yields an empty array.
        If pixelCount <= 0 Then Return Array.Empty(Of Byte)()
        Dim colours(pixelCount - 1) As Byte
        SyncLock _borderChangesSync
            ' Locate the colour in effect at the first pixel, then advance the
            ' cursor as each subsequent two-pixel T-state is processed.
            Dim first = _borderHistoryStartIndex
            Dim last = _borderChanges.Count - 1
            Dim index = first
            Dim current = _borderHistoryBaseColour
            If first <= last Then
                Dim lo = first
                Dim hi = last
                Dim result = -1
                While lo <= hi
                    Dim mid = lo + (hi - lo) \ 2
                    ' Same search as GetBorderColourAt, finding the last change at or before the
                    ' first pixel.
                    If _borderChanges(mid).TState <= firstPixelTState Then result = mid : lo = mid + 1 Else hi = mid - 1
                End While
                ' index now points to the first change after the starting colour, ready for the
                ' forward sweep.
                If result >= first Then current = _borderChanges(result).Colour : index = result + 1
            End If
            For x = 0 To pixelCount - 1
                ' Two pixels share each T-state. Example: firstPixelTState 1000 with a change at
                ' 1001 gives pixels 0 and 1 the old colour and pixels 2 and 3 the new one.
                Dim cellTState = firstPixelTState + (x \ 2)
                ' The cursor only moves forward, so a whole scanline costs one search plus a
                ' single linear pass.
                While index <= last AndAlso _borderChanges(index).TState <= cellTState
                    current = _borderChanges(index).Colour
                    index += 1
                End While
                colours(x) = current
            Next
        End SyncLock
        Return colours
    End Function

    Public Function GetBorderColourAtFrame(frameNumber As Long, frameTState As Integer) As Byte

        ' Frame numbers are treated as one-based, so frames 0 and 1 both start at T-state 0, and
        ' the frame T-state is clamped to 0..69887. Example: frame 3 at T-state 500 gives 2 ×
        ' 69888 + 500 = 140276.
        Dim tState = (Math.Max(0L, frameNumber - 1) * 69888L) +
                     Math.Max(0, Math.Min(frameTState, 69887))

        Return GetBorderColourAt(tState)

    End Function

    ''' <summary>
    ''' Presses the specified key.
    ''' </summary>
    ''' <param name="row">The keyboard row from 0 to 7.</param>
    ''' <param name="column">The keyboard column from 0 to 4.</param>
    Public Sub KeyDown(row As Integer, column As Integer)

        ' Validation throws before the lock is taken, so an invalid key leaves the matrix
        ' unchanged.
        ValidateKey(row, column)

        Dim before As Byte
        Dim after As Byte

        SyncLock _keyboardSync
            before = _keyboardRows(row)

            ' Clearing the column bit marks the key as held, and repeating KeyDown leaves the row
            ' as it is. Example: row 7, column 0 turns &H1F into &H1E.
            _keyboardRows(row) = CByte(
            _keyboardRows(row) And
            Not CByte(1 << column))

            after = _keyboardRows(row)
        End SyncLock
        If DiagnosticsEnabled Then
            TraceSpaceEndToEnd("KEY DOWN row=" & row.ToString() & " col=" & column.ToString() & " ROW7=" & after.ToString("X2"))
            TraceKeyboardEvent("KEY DOWN row=" & row.ToString() & " col=" & column.ToString() &
                     " BEFORE=" & before.ToString("X2") &
                     " AFTER=" & after.ToString("X2"))
        End If
    End Sub
    ''' <summary>
    ''' Replaces all four cursor flags at once. ReadPort sees the change only after UpdateTiming
    ''' latches the next frame.
    ''' </summary>
    Public Sub SetVirtualCursorState(left As Boolean, down As Boolean, up As Boolean, right As Boolean)
        Dim state As Byte = 0
        If left Then state = state Or 1
        If down Then state = state Or 2
        If up Then state = state Or 4
        If right Then state = state Or 8
        SyncLock _keyboardSync
            _virtualCursorKeys = state
        End SyncLock
    End Sub

    ' Manage the virtual cursor keys from their virtual key codes.
    Public Sub SetVirtualCursorKey(keyCode As Integer, pressed As Boolean)
        Dim key As Byte
        ' 37, 38, 39 and 40 are the Windows virtual-key codes for the left, up, right and down
        ' arrows. They map to the same bits as SetVirtualCursorState.
        Select Case keyCode
            Case 37 : key = &H1
            Case 40 : key = &H2
            Case 38 : key = &H4
            Case 39 : key = &H8
            Case Else : Throw New ArgumentOutOfRangeException(NameOf(keyCode))
        End Select
        SyncLock _keyboardSync
            If pressed Then
                _virtualCursorKeys = _virtualCursorKeys Or key
            Else
                ' Releasing clears only this key's bit, so other held cursor keys remain set.
                _virtualCursorKeys = _virtualCursorKeys And Not key
            End If
        End SyncLock
        If DiagnosticsEnabled Then TraceKeyboardEvent("VIRTUAL CURSOR VK=" & keyCode.ToString() & If(pressed, " DOWN", " UP"))
    End Sub
    Public Sub KeyUp(row As Integer, column As Integer)

        ValidateKey(row, column)

        Dim before As Byte
        Dim after As Byte

        SyncLock _keyboardSync
            before = _keyboardRows(row)

            ' Setting the column bit releases the key; releasing a key that is not held has no
            ' effect.
            _keyboardRows(row) = CByte(
            _keyboardRows(row) Or
            (1 << column))

            after = _keyboardRows(row)
        End SyncLock
        If DiagnosticsEnabled Then
            TraceSpaceEndToEnd("KEY UP row=" & row.ToString() & " col=" & column.ToString() & " ROW7=" & after.ToString("X2"))

            TraceKeyboardEvent("KEY UP row=" & row.ToString() & " col=" & column.ToString() &
                     " BEFORE=" & before.ToString("X2") &
                     " AFTER=" & after.ToString("X2"))
        End If
    End Sub

    ''' <summary>
    ''' The latched cursor copy is not cleared, so cursor keys may still read as held until
    ''' UpdateTiming reaches the next frame.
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
    ''' The copy is taken under the lock, so callers get a consistent snapshot that later key
    ''' changes do not alter.
    ''' </summary>
    Public Function GetKeyboardMatrix() As Byte()
        Dim current(KeyboardRowCount - 1) As Byte

        SyncLock _keyboardSync
            Array.Copy(_keyboardRows, current, KeyboardRowCount)
        End SyncLock

        Return current

    End Function

    ''' <summary>
    ''' Row must be 0..7 and column 0..4; anything else throws ArgumentOutOfRangeException.
    ''' </summary>
    Private Shared Sub ValidateKey(row As Integer, column As Integer)

        If row < 0 OrElse row >= KeyboardRowCount Then
            Throw New ArgumentOutOfRangeException(NameOf(row))
        End If

        If column < 0 OrElse column >= KeyboardColumnCount Then
            Throw New ArgumentOutOfRangeException(NameOf(column))
        End If

    End Sub

End Class
End Namespace
