Imports System.IO
Imports System.IO.Compression
Imports System.Text

Namespace SpectrumEmulator
Public NotInheritable Class SpectrumTape

    ''' <summary>
    ''' Standard ROM-loader timings in T-states. Each pilot, sync and bit pulse becomes one Pulse
    ''' segment, and the EAR level flips when that pulse ends. A bit is written as two equal pulses,
    ''' so a 1 bit lasts 3420 T-states and a 0 bit lasts 1710.
    ''' </summary>
    Private Const PilotPulse As Integer = 2168
    Private Const Sync1Pulse As Integer = 667
    Private Const Sync2Pulse As Integer = 735
    Private Const ZeroPulse As Integer = 855
    Private Const OnePulse As Integer = 1710
    ''' <summary>
    ''' AddStandardSpeedBlock picks one of these pilot counts from the block's first byte: below 128
    ''' gets the longer header tone, 128 or more gets the shorter data tone.
    ''' </summary>
    Private Const HeaderPilotCount As Integer = 8063
    Private Const DataPilotCount As Integer = 3223
    ''' <summary>
    ''' TZX file header size: seven signature characters, the 0x1A marker, then major and minor
    ''' version bytes. Block parsing starts right after it.
    ''' </summary>
    Private Const TzxHeaderLength As Integer = 10

    ''' <summary>
    ''' One step of the prebuilt waveform. Playback walks the list with _segmentIndex and counts
    ''' Duration down in T-states. The Mode effect applies when a timed step ends, or as soon as a
    ''' zero-length step is entered.
    ''' </summary>
    Private NotInheritable Class TapeSegment
        ''' <summary>
        ''' Length in T-states. It stays 0 for SetLevel, Toggle, stop and Branch steps, which
        ''' EnterCurrentSegmentLocked consumes without using any time.
        ''' </summary>
        Public Duration As Long
        Public Mode As SegmentMode
        Public Level As Boolean
        ''' <summary>
        ''' 1-based index of the TZX block that produced the segment, as reported by
        ''' CurrentTzxBlockNumber. Repeated loop bodies carry the same number on every pass.
        ''' </summary>
        Public BlockNumber As Integer
        ''' <summary>
        ''' Used only by Branch segments: the index in the segment list where playback continues.
        ''' </summary>
        Public TargetSegmentIndex As Integer
    End Class

    ''' <summary>
    ''' A block as cut by ParseTzxBlocks. Payload is every byte after the ID byte, including the
    ''' block's own length fields, so each Add routine reads offsets counted from the byte after the
    ''' ID.
    ''' </summary>
    Private NotInheritable Class TzxBlock
        Public Id As Byte
        Public Payload As Byte()
    End Class

    ''' <summary>
    ''' Loop state while LoadTzx unrolls a loop. StartIndex is the loop-start block, so each new
    ''' pass resumes at StartIndex + 1. Remaining counts the passes still to run.
    ''' </summary>
    Private NotInheritable Class LoopFrame
        Public StartIndex As Integer
        Public Remaining As Integer
    End Class

    ''' <summary>
    ''' Call-sequence state. Targets holds absolute block indexes, NextTarget is the target
    ''' currently running, and ReturnIndex is the block after the call block, where control resumes
    ''' once every target has returned.
    ''' </summary>
    Private NotInheritable Class CallFrame
        Public ReturnIndex As Integer
        Public Targets As Integer()
        Public NextTarget As Integer
    End Class

    ''' <summary>
    ''' What happens to the EAR level when a segment is entered or completed.
    ''' AdvanceToPositionLocked and EnterCurrentSegmentLocked interpret these modes together.
    ''' </summary>
    Private Enum SegmentMode As Byte
        ''' <summary>
        ''' Takes Duration T-states, then inverts the EAR level and records that edge.
        ''' </summary>
        Pulse
        ''' <summary>
        ''' Silence of Duration T-states with no edge.
        ''' </summary>
        Pause
        ''' <summary>
        ''' Forces the EAR level to Level on entry and takes no time.
        ''' </summary>
        SetLevel
        ''' <summary>
        ''' Halts playback; the cursor moves past it so the next start resumes after it.
        ''' </summary>
        StopTape
        ''' <summary>
        ''' Halts only while Stop48KMode is true, and is skipped like a zero-length step otherwise.
        ''' The mode is read at playback time, not at load time.
        ''' </summary>
        StopTape48KOnly
        ''' <summary>
        ''' Keeps the current level for Duration T-states. Direct and sampled recordings use it
        ''' after a SetLevel.
        ''' </summary>
        Hold
        ''' <summary>
        ''' Inverts the EAR level on entry and takes no time.
        ''' </summary>
        Toggle
        ''' <summary>
        ''' Jumps the cursor to TargetSegmentIndex. It closes a cycle in the block graph so the
        ''' waveform repeats instead of being unrolled forever.
        ''' </summary>
        Branch
    End Enum

    ''' <summary>
    ''' Every public instance member takes this lock. Methods ending in Locked expect the caller to
    ''' hold it already. The Shared builders touch only their arguments, so they run without it.
    ''' </summary>
    Private ReadOnly _syncRoot As New Object()
    ''' <summary>
    ''' The TZX waveform built by LoadTzx. It stays empty for TAP files, which can only be fed block
    ''' by block through the peek and consume calls.
    ''' </summary>
    Private ReadOnly _segments As New List(Of TapeSegment)()
    ''' <summary>
    ''' Data blocks as stored on tape (flag byte through checksum), filled by both formats. The
    ''' fast-load calls and the screenshot lookup read from here.
    ''' </summary>
    Private ReadOnly _blocks As New List(Of Byte())()

    ''' <summary>
    ''' Fast-load cursor into _blocks. It moves independently of the waveform cursor, and
    ''' ResetPositionLocked rewinds both.
    ''' </summary>
    Private _nextBlockIndex As Integer
    Private _loaded As Boolean
    Private _playing As Boolean
    Private _isTzx As Boolean
    Private _fileName As String = ""
    ''' <summary>
    ''' Every place that adds to the block list also increments this count, so after a load it
    ''' equals _blocks.Count.
    ''' </summary>
    Private _blockCount As Integer

    Private _segmentIndex As Integer
    ''' <summary>
    ''' T-states left in the current segment. Zero means the segment still has to be entered, or is
    ''' already used up.
    ''' </summary>
    Private _segmentRemaining As Long
    ''' <summary>
    ''' Current EAR input level. It is forced low at the end of the tape and on rewind.
    ''' </summary>
    Private _earLevel As Boolean
    ''' <summary>
    ''' Emulator T-state of the last advance. -1 marks the transport as stopped, and zero-length
    ''' edges then record their time as 0.
    ''' </summary>
    Private _lastTState As Long = -1
    ''' <summary>
    ''' Emulator T-state that maps to tape position 0 for the current run. TapeStart computes it so
    ''' the position carries on from _transportPosition; -1 means it is not yet set.
    ''' </summary>
    Private _startTState As Long = -1
    ''' <summary>
    ''' T-states of waveform consumed since the last rewind. AdvanceToPositionLocked never lets it
    ''' go backwards.
    ''' </summary>
    Private _transportPosition As Long
    Private _tapeAudioEnabled As Boolean
    ''' <summary>
    ''' Defaults to true, so stop-in-48K-mode blocks halt the tape unless the caller turns this off.
    ''' </summary>
    Private _stop48KMode As Boolean = True
    ''' <summary>
    ''' Cap on buffered edges. Once full, RecordTapeAudioTransitionLocked drops the oldest edge
    ''' before adding a new one.
    ''' </summary>
    Private Const TapeAudioTransitionLimit As Integer = 131072
    Private ReadOnly _tapeAudioTransitions As New List(Of SpectrumTapeAudioTransition)()

    Public ReadOnly Property IsLoaded As Boolean
        Get
            SyncLock _syncRoot
                Return _loaded
            End SyncLock
        End Get
    End Property

    Public Property Stop48KMode As Boolean
        Get
            SyncLock _syncRoot
                Return _stop48KMode
            End SyncLock
        End Get
        Set(value As Boolean)
            SyncLock _syncRoot
                _stop48KMode = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Turning audio off also empties the buffer, so edges queued before the switch are never
    ''' handed out later.
    ''' </summary>
    Public Property TapeAudioEnabled As Boolean
        Get
            SyncLock _syncRoot
                Return _tapeAudioEnabled
            End SyncLock
        End Get
        Set(value As Boolean)
            SyncLock _syncRoot
                _tapeAudioEnabled = value
                If Not value Then
                    _tapeAudioTransitions.Clear()
                End If
            End SyncLock
        End Set
    End Property

    Public ReadOnly Property IsPlaying As Boolean
        Get
            SyncLock _syncRoot
                Return _playing
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property IsTzx As Boolean
        Get
            SyncLock _syncRoot
                Return _isTzx
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property FileName As String
        Get
            SyncLock _syncRoot
                Return _fileName
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property NextBlockIndex As Integer
        Get
            SyncLock _syncRoot
                Return _nextBlockIndex
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property BlockCount As Integer
        Get
            SyncLock _syncRoot
                Return _blockCount
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Index of the last block handed out through TapeConsumeNextBlock; it is -1 before any block
    ''' has been consumed.
    ''' </summary>
    Public ReadOnly Property CurrentFastBlockIndex As Integer
        Get
            SyncLock _syncRoot
                Return _nextBlockIndex - 1
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 for TAP files or when the cursor has run past the end. Otherwise it returns the
    ''' 1-based block number stored on the segment under the cursor.
    ''' </summary>
    Public ReadOnly Property CurrentTzxBlockNumber As Integer
        Get
            SyncLock _syncRoot
                If Not _isTzx OrElse _segmentIndex < 0 OrElse _segmentIndex >= _segments.Count Then Return 0
                Return _segments(_segmentIndex).BlockNumber
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Parses into local lists first and swaps them in under the lock only at the end. A missing
    ''' file or a parse failure therefore throws before anything changes, and the previously loaded
    ''' tape stays intact.
    ''' </summary>
    Public Sub TapeLoad(filename As String)
        If String.IsNullOrWhiteSpace(filename) Then
            Throw New ArgumentException("A TAP or TZX filename must be supplied.", NameOf(filename))
        End If

        If Not File.Exists(filename) Then
            Throw New FileNotFoundException("Tape file not found.", filename)
        End If

        Dim segments As New List(Of TapeSegment)()
        Dim blocks As New List(Of Byte())()
        Dim count As Integer = 0

        ' Either the signature or a .tzx extension selects the TZX path. A .tzx file with a bad
        ' signature then fails inside LoadTzx with InvalidDataException instead of being read as
        ' TAP.
        Dim tzx As Boolean = LooksLikeTzxFile(filename) OrElse
            String.Equals(Path.GetExtension(filename), ".tzx", StringComparison.OrdinalIgnoreCase)

        If tzx Then
            LoadTzx(filename, segments, blocks, count)
        Else
            LoadTap(filename, blocks, count)
        End If

        ' Loading always leaves the transport stopped and rewound, and discards edges queued from
        ' the previous tape.
        SyncLock _syncRoot
            _segments.Clear()
            _segments.AddRange(segments)
            _blocks.Clear()
            _blocks.AddRange(blocks)
            _loaded = True
            _playing = False
            _isTzx = tzx
            _fileName = filename
            _blockCount = count
            _tapeAudioTransitions.Clear()
            ' Rewinding also applies any zero-length level steps at the start of the waveform, so
            ' the EAR level is correct before the first start.
            ResetPositionLocked()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Checks the signature only and never throws. Short files, read errors and wrong bytes all
    ''' return false, and TapeLoad then falls back to the extension.
    ''' </summary>
    Private Shared Function LooksLikeTzxFile(filename As String) As Boolean
        Try
            Using stream As New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.Read)
                If stream.Length < TzxHeaderLength Then Return False

                ' A VB upper bound of 8 gives nine bytes: seven signature characters, the 0x1A
                ' marker and the major version byte.
                Dim header(8) As Byte
                If stream.Read(header, 0, header.Length) < header.Length Then Return False

                If Encoding.ASCII.GetString(header, 0, 7) <> "ZXTape!" Then Return False
                Return header(7) = &H1A
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A TAP file is a sequence of 2-byte little-endian lengths, each followed by that many bytes.
    ''' Only the bytes are kept, without the length prefix. A file that ends partway through a
    ''' prefix or a block throws InvalidDataException; an empty file loads with zero blocks.
    ''' </summary>
    Private Shared Sub LoadTap(filename As String, blocks As List(Of Byte()), ByRef count As Integer)
        Using stream As New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.Read)
            Using reader As New BinaryReader(stream)
                While stream.Position < stream.Length
                    If stream.Length - stream.Position < 2 Then
                        Throw New InvalidDataException("The TAP file ends with an incomplete block length.")
                    End If

                    Dim length As Integer = reader.ReadUInt16()
                    ' Checking against the bytes left before reading stops ReadBytes from silently
                    ' returning a short array.
                    If length > (stream.Length - stream.Position) Then
                        Throw New InvalidDataException("A TAP block extends beyond the end of the file.")
                    End If

                    Dim block As Byte() = reader.ReadBytes(length)
                    If block.Length <> length Then
                        Throw New EndOfStreamException("Unexpected end of TAP block.")
                    End If

                    blocks.Add(block)
                    count += 1
                End While
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Builds a linear waveform by walking TZX blocks in control-flow order. Jumps, loops, call
    ''' sequences and select blocks are resolved at load time, so playback only follows the segment
    ''' list plus the Branch segments that close cycles. Unplayable files throw and leave the
    ''' caller's lists partly filled; TapeLoad discards them.
    ''' </summary>
    Private Shared Sub LoadTzx(filename As String, segments As List(Of TapeSegment), blocks As List(Of Byte()), ByRef count As Integer)
        Dim data As Byte() = File.ReadAllBytes(filename)
        If data.Length < TzxHeaderLength OrElse
                Encoding.ASCII.GetString(data, 0, 7) <> "ZXTape!" OrElse
                data(7) <> &H1A Then
            Throw New InvalidDataException("The file is not a valid TZX tape image.")
        End If

        ' Only the major version is checked, so any 1.x minor version is accepted.
        Dim major As Integer = data(8)
        Dim minor As Integer = data(9)
        If major > 1 Then
            Throw New NotSupportedException($"TZX major version {major.ToString()}.{minor.ToString("00")} is newer than the supported v1.x format.")
        End If

        Dim tzxBlocks As List(Of TzxBlock) = ParseTzxBlocks(data)
        If tzxBlocks.Count = 0 Then
            Throw New InvalidDataException("The TZX contains no blocks.")
        End If

        ' Guarantees the waveform ends in a stop. If the last block in file order is not a
        ' stop-in-48K block or a zero-length pause, a zero-length pause is appended, which LoadTzx
        ' turns into StopTape.
        Dim finalType As TzxBlock = tzxBlocks(tzxBlocks.Count - 1)
        If Not (finalType.Id = &H2A OrElse (finalType.Id = &H20 AndAlso finalType.Payload IsNot Nothing AndAlso
                                             finalType.Payload.Length >= 2 AndAlso ReadUInt16(finalType.Payload, 0) = 0)) Then
            ' A trailing standard-speed block has its pause field cleared, so the appended stop
            ' follows the data directly with no silence between them.
            If finalType.Id = &H10 AndAlso finalType.Payload IsNot Nothing AndAlso finalType.Payload.Length >= 4 Then
                finalType.Payload(0) = 0
                finalType.Payload(1) = 0
            End If

            tzxBlocks.Add(New TzxBlock() With {.Id = &H20, .Payload = New Byte(1) {}})
        End If

        ' Upper bound on blocks processed in total, so runaway control flow fails instead of
        ' hanging. With 3 blocks the limit is 10000; with 100 blocks it is 200000.
        Dim iteration As Integer = 0
        Dim iterationLimit As Integer = Math.Max(10000, tzxBlocks.Count * 2000)
        Dim currentBlockIndex As Integer = 0
        Dim loopStack As New Stack(Of LoopFrame)()
        Dim callStack As New Stack(Of CallFrame)()
        ' Per-block visit count. Together with the 4096 limit below, it stops a single block from
        ' being unrolled endlessly, even while the overall limit still has room.
        Dim visitCounts(tzxBlocks.Count - 1) As Integer
        ' Maps a block index to the index of the first segment emitted for it on the first visit.
        ' A later Branch can then point back at that block's waveform.
        Dim blockSegmentIndexes As New Dictionary(Of Integer, Integer)()

        ' The loop ends when control moves past the last block. Jump, call and select targets are
        ' validated, so only advancing or returning can reach an index outside the list.
        While currentBlockIndex >= 0 AndAlso currentBlockIndex < tzxBlocks.Count
            iteration += 1
            If iteration > iterationLimit Then
                Throw New InvalidDataException("The TZX control-flow graph exceeded the safety limit; a jump/loop/call sequence is probably malformed or infinite.")
            End If

            visitCounts(currentBlockIndex) += 1
            If visitCounts(currentBlockIndex) > 4096 Then
                Throw New InvalidDataException("The TZX control-flow graph revisited one block too many times.")
            End If

            ' A block seen again with no loop or call open means the control flow has cycled. For
            ' example, block 0 is data and block 1 jumps by -1. A Branch to the segments of block
            ' 0 is emitted and unrolling stops, so playback repeats the tape. Inside loops and
            ' calls, revisits are expected repeats and are unrolled instead.
            If loopStack.Count = 0 AndAlso callStack.Count = 0 AndAlso blockSegmentIndexes.ContainsKey(currentBlockIndex) Then
                segments.Add(New TapeSegment() With {
                    .Duration = 0,
                    .Mode = SegmentMode.Branch,
                    .TargetSegmentIndex = blockSegmentIndexes(currentBlockIndex),
                    .BlockNumber = currentBlockIndex + 1
                })
                Exit While
            End If

            ' Only the first visit is recorded. If the block emits no segments, the stored index
            ' points to whichever segment the following blocks emit first.
            If Not blockSegmentIndexes.ContainsKey(currentBlockIndex) Then
                blockSegmentIndexes.Add(currentBlockIndex, segments.Count)
            End If

            Dim block As TzxBlock = tzxBlocks(currentBlockIndex)
            Dim firstSegment As Integer = segments.Count
            ' Cleared by the control-flow cases, which set currentBlockIndex themselves.
            Dim advance As Boolean = True

            Select Case block.Id
                Case &H10
                    ' Standard-speed and turbo blocks also add their bytes to the block list, so
                    ' both the fast-load path and the waveform see them.
                    AddStandardSpeedBlock(segments, blocks, block.Payload, count)

                Case &H11
                    AddTurboSpeedBlock(segments, blocks, block.Payload, count)

                Case &H12
                    ' Pure tone: a 2-byte pulse length and a 2-byte pulse count, emitted as that
                    ' many equal pulses.
                    EnsurePayloadLength(block, 4)
                    Dim toneLength As Integer = ReadUInt16(block.Payload, 0)
                    Dim toneCount As Integer = ReadUInt16(block.Payload, 2)
                    AddPureTone(segments, toneLength, toneCount)

                Case &H13
                    ' Pulse sequence: a count byte followed by that many 2-byte pulse lengths,
                    ' each emitted as one pulse.
                    EnsurePayloadLength(block, 1)
                    Dim pulseCount As Integer = block.Payload(0)
                    EnsurePayloadLength(block, 1 + (pulseCount * 2))
                    For pulseIndex As Integer = 0 To pulseCount - 1
                        AddPulse(segments, ReadUInt16(block.Payload, 1 + (pulseIndex * 2)))
                    Next

                Case &H14
                    AddPureDataBlock(segments, block.Payload)

                Case &H15
                    AddDirectRecording(segments, block.Payload)

                Case &H18
                    AddCswRecording(segments, block.Payload)

                Case &H19
                    AddGeneralizedData(segments, block.Payload)

                Case &H20
                    ' A zero-millisecond pause is the TZX stop marker and becomes an unconditional
                    ' StopTape. Other values become silence at 3500 T-states per millisecond, so
                    ' 1000 ms gives 3,500,000 T-states.
                    EnsurePayloadLength(block, 2)
                    Dim pauseMs As Integer = ReadUInt16(block.Payload, 0)
                    If pauseMs = 0 Then
                        AddStopTape(segments)
                    Else
                        AddPause(segments, CLng(pauseMs) * 3500)
                    End If

                Case &H23
                    EnsurePayloadLength(block, 2)
                    ' The jump offset is signed and relative to this block. At index 5, an offset
                    ' of -2 goes to index 3. An offset of 0 re-enters this block until the visit
                    ' limit throws.
                    Dim jumpOffset As Integer = ReadInt16(block.Payload, 0)
                    Dim jumpTarget As Integer = currentBlockIndex + jumpOffset
                    ValidateBlockIndex(jumpTarget, tzxBlocks.Count, "jump")
                    currentBlockIndex = jumpTarget
                    advance = False

                Case &H24
                    EnsurePayloadLength(block, 2)
                    ' Pushes the loop. The loop-end block then sends control back to the block
                    ' after this one until the count runs out, so the body is emitted loopCount
                    ' times in full.
                    Dim loopCount As Integer = ReadUInt16(block.Payload, 0)
                    If loopCount = 0 Then
                        Throw New InvalidDataException("TZX loop count cannot be zero.")
                    End If

                    loopStack.Push(New LoopFrame() With {
                        .StartIndex = currentBlockIndex,
                        .Remaining = loopCount
                    })

                Case &H25
                    If loopStack.Count = 0 Then
                        Throw New InvalidDataException("TZX loop end encountered without a matching loop start.")
                    End If

                    ' Loops nest through the stack, and this end closes the innermost one. With a
                    ' count of 3, Remaining goes 3→2 and repeats, 2→1 and repeats, then 1→0 and
                    ' pops, so the body plays three times.
                    Dim loop1 As LoopFrame = loopStack.Peek()
                    loop1.Remaining -= 1
                    If loop1.Remaining > 0 Then
                        currentBlockIndex = loop1.StartIndex + 1
                        advance = False
                    Else
                        loopStack.Pop()
                    End If

                Case &H26
                    EnsurePayloadLength(block, 2)
                    ' A 2-byte count of signed 2-byte offsets, each relative to this call block.
                    ' All targets are validated before any is entered, so a bad offset fails
                    ' before any segments are emitted for the sequence.
                    Dim callCount As Integer = ReadUInt16(block.Payload, 0)
                    EnsurePayloadLength(block, 2 + (callCount * 2))
                    If callCount <= 0 Then
                        Throw New InvalidDataException("TZX call sequence contains no targets.")
                    End If

                    Dim targets(callCount - 1) As Integer
                    For callIndex As Integer = 0 To callCount - 1
                        Dim callOffset As Integer = ReadInt16(block.Payload, 2 + (callIndex * 2))
                        targets(callIndex) = currentBlockIndex + callOffset
                        ValidateBlockIndex(targets(callIndex), tzxBlocks.Count, "call")
                    Next

                    ' Control goes to the first target. Each return block then moves to the next
                    ' target, and after the last one control resumes at the block after this call.
                    callStack.Push(New CallFrame() With {
                        .ReturnIndex = currentBlockIndex + 1,
                        .Targets = targets,
                        .NextTarget = 0
                    })

                    currentBlockIndex = targets(0)
                    advance = False

                Case &H27
                    If callStack.Count = 0 Then
                        Throw New InvalidDataException("TZX return block encountered without a matching call sequence.")
                    End If

                    ' Returns always apply to the innermost call sequence on the stack.
                    Dim frame As CallFrame = callStack.Peek()
                    frame.NextTarget += 1
                    If frame.NextTarget < frame.Targets.Length Then
                        currentBlockIndex = frame.Targets(frame.NextTarget)
                        advance = False
                    Else
                        callStack.Pop()
                        currentBlockIndex = frame.ReturnIndex
                        advance = False
                    End If

                Case &H28
                    EnsurePayloadLength(block, 3)
                    ' Select layout: a 2-byte length counting the bytes after itself, an option
                    ' count, then the options. The length must match the payload exactly.
                    Dim selectLength As Integer = ReadUInt16(block.Payload, 0)
                    If selectLength <> block.Payload.Length - 2 Then
                        Throw New InvalidDataException("TZX select block length does not match its payload.")
                    End If

                    If block.Payload(2) <= 0 Then
                        Throw New InvalidDataException("TZX select block contains no options.")
                    End If

                    ' The first option is taken.
                    Const firstOption As Integer = 3
                    ' Each option is a signed 2-byte block offset, a description length byte and
                    ' the description text. Only the first option's jump is read; its text is
                    ' bounds-checked but not used.
                    EnsurePayloadLength(block, firstOption + 3)
                    Dim jumpFromSelect As Integer = ReadInt16(block.Payload, firstOption)
                    Dim descriptionLength As Integer = block.Payload(firstOption + 2)
                    EnsurePayloadLength(block, firstOption + 3 + descriptionLength)
                    Dim selectTarget As Integer = currentBlockIndex + jumpFromSelect
                    ValidateBlockIndex(selectTarget, tzxBlocks.Count, "select")
                    currentBlockIndex = selectTarget
                    advance = False

                Case &H2A
                    EnsurePayloadLength(block, 4)
                    ' A stop-in-48K block carries a 4-byte length that must be zero. Whether it
                    ' actually halts is decided during playback by Stop48KMode.
                    If ReadUInt32(block.Payload, 0) <> 0 Then
                        Throw New InvalidDataException("TZX 0x2A stop block has an invalid length.")
                    End If
                    AddStopTape48KOnly(segments)

                Case &H2B
                    ' Signal-level block: a 4-byte length that must be 1, then one level byte of 0
                    ' or 1. It becomes a zero-length SetLevel.
                    EnsurePayloadLength(block, 5)
                    If ReadUInt32(block.Payload, 0) <> 1 Then
                        Throw New InvalidDataException("TZX 0x2B signal-level block has an invalid length.")
                    End If
                    Dim level As Byte = block.Payload(4)
                    If level > 1 Then
                        Throw New InvalidDataException("TZX 0x2B signal level must be 0 or 1.")
                    End If
                    AddSetLevel(segments, level <> 0)

                Case &H16, &H17
                    If block.Id = &H16 Then
                        AddDeprecatedC64RomBlock(segments, block.Payload)
                    Else
                        AddDeprecatedC64TurboBlock(segments, block.Payload)
                    End If

                ' These IDs are accepted so tapes containing them still load. They emit no
                ' segments and fall through to the next block.
                Case &H21, &H22, &H30, &H31, &H32, &H33, &H34, &H35, &H39, &H40, &H5A
                    ' Informational blocks produce no waveform.

                Case Else
                    Throw New NotSupportedException($"TZX block type 0x{block.Id.ToString("X2")} is not supported by the Spectrum tape transport.")
            End Select

            ' Tags this block's new segments with its 1-based number. Control-flow cases that
            ' changed currentBlockIndex emit no segments, so the number always belongs to the
            ' block that produced them.
            If segments.Count > firstSegment Then
                For segmentIndex As Integer = firstSegment To segments.Count - 1
                    segments(segmentIndex).BlockNumber = currentBlockIndex + 1
                Next
            End If

            If advance Then currentBlockIndex += 1
        End While

        ' Cannot normally trigger, because the forced final stop always emits a StopTape. It
        ' remains a guard if that step changes.
        If segments.Count = 0 Then
            Throw New InvalidDataException("The TZX contains no playable tape data.")
        End If
    End Sub

    ''' <summary>
    ''' Cuts the byte stream after the header into blocks. Each block's size comes from the fixed or
    ''' length-prefixed layout of its ID. Bounds are checked before any length field is read and
    ''' again before copying. Unknown IDs throw, because without a layout the next block's position
    ''' cannot be found.
    ''' </summary>
    Private Shared Function ParseTzxBlocks(data As Byte()) As List(Of TzxBlock)
        Dim result As New List(Of TzxBlock)()
        Dim position As Integer = TzxHeaderLength

        While position < data.Length
            Dim blockId As Byte = data(position)
            Dim payloadOffset As Integer = position + 1
            Dim totalLength As Integer

            Select Case blockId
                Case &H10
                    ' For each ID, the first check covers the fixed fields needed to read the
                    ' length; totalLength is then the fixed part plus any variable data.
                    EnsureRaw(data, payloadOffset, 4)
                    Dim payloadLength As Integer = ReadUInt16(data, payloadOffset + 2)
                    totalLength = 4 + payloadLength
                Case &H11
                    EnsureRaw(data, payloadOffset, 18)
                    Dim payloadLength As Integer = ReadUInt24(data, payloadOffset + 15)
                    totalLength = 18 + payloadLength
                Case &H12
                    totalLength = 4
                Case &H13
                    EnsureRaw(data, payloadOffset, 1)
                    totalLength = 1 + (data(payloadOffset) * 2)
                Case &H14
                    EnsureRaw(data, payloadOffset, 10)
                    Dim payloadLength As Integer = ReadUInt24(data, payloadOffset + 7)
                    totalLength = 10 + payloadLength
                Case &H15
                    EnsureRaw(data, payloadOffset, 8)
                    Dim payloadLength As Integer = ReadUInt24(data, payloadOffset + 5)
                    totalLength = 8 + payloadLength
                Case &H16
                    EnsureRaw(data, payloadOffset, 4)
                    ' For these two IDs the 4-byte length counts itself, so the payload is exactly
                    ' that many bytes. The C64 builders compare payload.Length with this same
                    ' field.
                    totalLength = CInt(ReadUInt32(data, payloadOffset))
                Case &H17
                    EnsureRaw(data, payloadOffset, 4)
                    totalLength = CInt(ReadUInt32(data, payloadOffset))
                Case &H18, &H19
                    EnsureRaw(data, payloadOffset, 4)
                    ' Here the 4-byte length excludes itself, hence the added 4. The CSW and
                    ' generalized builders check the same relation.
                    Dim payloadLength As Integer = CInt(ReadUInt32(data, payloadOffset))
                    totalLength = 4 + payloadLength
                Case &H20
                    totalLength = 2
                Case &H21
                    EnsureRaw(data, payloadOffset, 1)
                    totalLength = 1 + data(payloadOffset)
                Case &H22, &H25, &H27, &H34
                    ' IDs 0x22, 0x25 and 0x27 have no body and give an empty payload; ID 0x34 has
                    ' a fixed 8-byte body.
                    totalLength = If(blockId = &H34, 8, 0)
                Case &H23, &H24
                    totalLength = 2
                Case &H26
                    EnsureRaw(data, payloadOffset, 2)
                    Dim callCount As Integer = ReadUInt16(data, payloadOffset)
                    totalLength = 2 + (callCount * 2)
                Case &H28
                    EnsureRaw(data, payloadOffset, 3)
                    Dim selectLength As Integer = ReadUInt16(data, payloadOffset)
                    totalLength = 2 + selectLength
                Case &H2A
                    totalLength = 4
                Case &H2B
                    totalLength = 5
                Case &H30
                    EnsureRaw(data, payloadOffset, 1)
                    totalLength = 1 + data(payloadOffset)
                Case &H31
                    EnsureRaw(data, payloadOffset, 2)
                    totalLength = 2 + data(payloadOffset + 1)
                Case &H32
                    EnsureRaw(data, payloadOffset, 2)
                    totalLength = 2 + ReadUInt16(data, payloadOffset)
                Case &H33
                    EnsureRaw(data, payloadOffset, 1)
                    totalLength = 1 + (data(payloadOffset) * 3)
                Case &H35
                    EnsureRaw(data, payloadOffset, 20)
                    Dim customLength As Integer = CInt(ReadUInt32(data, payloadOffset + 16))
                    totalLength = 20 + customLength
                Case &H39
                    EnsureRaw(data, payloadOffset, 4)
                    Dim payloadLength As UInteger = ReadUInt32(data, payloadOffset)
                    ' Rejects lengths that would overflow Integer once the 4-byte prefix is added.
                    If payloadLength > CUInt(Integer.MaxValue - 4) Then
                        Throw New InvalidDataException($"TZX 0x39 extension length is too large at offset {position.ToString()}.")
                    End If

                    totalLength = 4 + CInt(payloadLength)
                Case &H40
                    EnsureRaw(data, payloadOffset, 4)
                    ' One byte comes before the 3-byte length, so the fixed part is 4 bytes.
                    Dim payloadLength As Integer = ReadUInt24(data, payloadOffset + 1)
                    totalLength = 4 + payloadLength
                Case &H5A
                    totalLength = 9
                Case Else
                    Throw New NotSupportedException($"TZX block type 0x{blockId.ToString("X2")} is not supported by the parser.")
            End Select

            ' This check catches a declared length that runs past the end of the file. It compares
            ' offset with data.Length - length, so the check itself cannot overflow.
            EnsureRaw(data, payloadOffset, totalLength)
            Dim block As New TzxBlock()
            block.Id = blockId
            block.Payload = New Byte(totalLength - 1) {}
            If totalLength > 0 Then
                Buffer.BlockCopy(data, payloadOffset, block.Payload, 0, totalLength)
            End If

            result.Add(block)
            ' The next block starts right after this payload; a zero-length payload advances by
            ' the ID byte alone.
            position = payloadOffset + totalLength
        End While

        Return result
    End Function

    ''' <summary>
    ''' Payload layout: a 2-byte pause in ms, a 2-byte data length, then the data. The data is
    ''' stored for fast loading and rendered with the ROM timings. The length must match exactly, so
    ''' trailing bytes are rejected.
    ''' </summary>
    Private Shared Sub AddStandardSpeedBlock(
        segments As List(Of TapeSegment),
        blocks As List(Of Byte()),
        payload As Byte(),
        ByRef count As Integer)

        If payload.Length < 4 Then
            Throw New InvalidDataException("TZX standard-speed block is incomplete.")
        End If

        Dim pauseMs As Integer = ReadUInt16(payload, 0)
        Dim dataLength As Integer = ReadUInt16(payload, 2)
        If payload.Length <> 4 + dataLength Then
            Throw New InvalidDataException("TZX standard-speed block length is invalid.")
        End If

        Dim data As Byte() = CopyBytes(payload, 4, dataLength)
        blocks.Add(data)
        count += 1

        ' Flag byte 0x00 (header) gives 8063 pilot pulses, and flag 0xFF (data) gives 3223. An
        ' empty block uses the data count, but AddTapeDataWaveform then emits only the pause.
        Dim pilotCount As Integer = If(data.Length > 0 AndAlso data(0) < 128, HeaderPilotCount, DataPilotCount)
        AddTapeDataWaveform(segments, data, PilotPulse, Sync1Pulse, Sync2Pulse, ZeroPulse, OnePulse, pilotCount, pauseMs, 8)
    End Sub

    ''' <summary>
    ''' Like the standard block, but every timing, the pilot count and the last-byte bit count come
    ''' from the payload's 18-byte fixed part.
    ''' </summary>
    Private Shared Sub AddTurboSpeedBlock(
        segments As List(Of TapeSegment),
        blocks As List(Of Byte()),
        payload As Byte(),
        ByRef count As Integer)

        If payload.Length < 18 Then
            Throw New InvalidDataException("TZX turbo block is incomplete.")
        End If

        Dim pilotLength As Integer = ReadUInt16(payload, 0)
        Dim syncLength1 As Integer = ReadUInt16(payload, 2)
        Dim syncLength2 As Integer = ReadUInt16(payload, 4)
        Dim zeroLength As Integer = ReadUInt16(payload, 6)
        Dim oneLength As Integer = ReadUInt16(payload, 8)
        Dim pilotCount As Integer = ReadUInt16(payload, 10)
        ' Only the top usedBits bits of the last byte are played. The range check keeps the bit
        ' loop between one and eight bits.
        Dim usedBits As Integer = payload(12)
        Dim pauseMs As Integer = ReadUInt16(payload, 13)
        Dim dataLength As Integer = ReadUInt24(payload, 15)

        If usedBits < 1 OrElse usedBits > 8 Then
            Throw New InvalidDataException("TZX turbo block specifies an invalid last-byte bit count.")
        End If

        If payload.Length <> 18 + dataLength Then
            Throw New InvalidDataException("TZX turbo block length is invalid.")
        End If

        Dim data As Byte() = CopyBytes(payload, 18, dataLength)
        blocks.Add(data)
        count += 1
        AddTapeDataWaveform(segments, data, pilotLength, syncLength1, syncLength2, zeroLength, oneLength, pilotCount, pauseMs, usedBits)
    End Sub

    ''' <summary>
    ''' A zero pulse length or zero count emits nothing.
    ''' </summary>
    Private Shared Sub AddPureTone(segments As List(Of TapeSegment), pulse As Integer, pulses As Integer)
        If pulse <= 0 OrElse pulses <= 0 Then Return

        For pulseIndex As Integer = 1 To pulses
            AddPulse(segments, pulse)
        Next
    End Sub

    ''' <summary>
    ''' Data bits only, with no pilot or sync. The 10-byte fixed part holds the zero and one pulse
    ''' lengths, the used-bits byte, a 2-byte pause and a 3-byte data length.
    ''' </summary>
    Private Shared Sub AddPureDataBlock(segments As List(Of TapeSegment), payload As Byte())
        If payload.Length < 9 Then
            Throw New InvalidDataException("TZX pure-data block is incomplete.")
        End If

        Dim zeroLength As Integer = ReadUInt16(payload, 0)
        Dim oneLength As Integer = ReadUInt16(payload, 2)
        Dim usedBits As Integer = payload(4)
        Dim pauseMs As Integer = ReadUInt16(payload, 5)
        Dim dataLength As Integer = ReadUInt24(payload, 7)

        If usedBits < 1 OrElse usedBits > 8 Then
            Throw New InvalidDataException("TZX pure-data block specifies an invalid last-byte bit count.")
        End If

        If payload.Length <> 10 + dataLength Then
            Throw New InvalidDataException("TZX pure-data block length is invalid.")
        End If

        ' Data begins at payload offset 10, which is the same value as TzxHeaderLength.
        AddDataBits(segments, payload, TzxHeaderLength, dataLength, usedBits, zeroLength, oneLength)
        If pauseMs > 0 Then AddPause(segments, CLng(pauseMs) * 3500)
    End Sub

    ''' <summary>
    ''' A sampled recording: each bit is one sample lasting tStatesPerSample T-states, with 1
    ''' meaning high. Runs of equal samples are merged into one SetLevel and one Hold, so long flat
    ''' stretches cost two segments instead of one per sample.
    ''' </summary>
    Private Shared Sub AddDirectRecording(segments As List(Of TapeSegment), payload As Byte())
        If payload.Length < 8 Then
            Throw New InvalidDataException("TZX direct-recording block is incomplete.")
        End If

        Dim tStatesPerSample As Integer = ReadUInt16(payload, 0)
        Dim pauseMs As Integer = ReadUInt16(payload, 2)
        Dim usedBits As Integer = payload(4)
        Dim dataLength As Integer = ReadUInt24(payload, 5)

        If tStatesPerSample <= 0 Then
            Throw New InvalidDataException("TZX direct-recording sample length must be greater than zero.")
        End If

        If usedBits < 1 OrElse usedBits > 8 Then
            Throw New InvalidDataException("TZX direct-recording block specifies an invalid last-byte bit count.")
        End If

        If payload.Length <> 8 + dataLength Then
            Throw New InvalidDataException("TZX direct-recording block length is invalid.")
        End If

        ' Full bytes contribute 8 bits and the last byte usedBits. Two data bytes with usedBits 3
        ' give 8 + 3 = 11 samples.
        Dim totalBits As Integer = If(dataLength = 0, 0, ((dataLength - 1) * 8) + usedBits)
        If totalBits = 0 Then
            If pauseMs > 0 Then AddPause(segments, CLng(pauseMs) * 3500)
            Return
        End If

        ' The first sample opens the first run, and each change of value closes the current run.
        ' With 79 T-states per sample, samples 1,1,0 become: SetLevel high, Hold 158, SetLevel
        ' low, Hold 79.
        Dim emitInitialLevel As Boolean = True
        Dim runSamples As Long = 0
        Dim runLevel As Boolean = False

        For bitIndex As Integer = 0 To totalBits - 1
            ' Samples are read most significant bit first within each byte.
            Dim bit As Boolean = (payload(8 + (bitIndex \ 8)) And (1 << (7 - (bitIndex And 7)))) <> 0

            If emitInitialLevel Then
                runLevel = bit
                runSamples = 1
                emitInitialLevel = False
            ElseIf bit = runLevel Then
                runSamples += 1
            Else
                AddDirectRun(segments, runLevel, runSamples, tStatesPerSample)
                runLevel = bit
                runSamples = 1
            End If
        Next

        AddDirectRun(segments, runLevel, runSamples, tStatesPerSample)
        If pauseMs > 0 Then AddPause(segments, CLng(pauseMs) * 3500)
    End Sub

    ''' <summary>
    ''' Sets the level explicitly instead of relying on pulse toggles, so the recorded level is
    ''' reproduced whatever the EAR level was before.
    ''' </summary>
    Private Shared Sub AddDirectRun(
        segments As List(Of TapeSegment),
        level As Boolean,
        samples As Long,
        tStatesPerSample As Integer)

        If samples <= 0 Then Return
        AddSetLevel(segments, level)
        AddHold(segments, samples * tStatesPerSample)
    End Sub

    ''' <summary>
    ''' Compressed square-wave data. After the 4-byte length come a 2-byte pause, a 3-byte sample
    ''' rate, a compression byte and a 4-byte pulse count. The encoded pulses follow at payload
    ''' offset 14. Each pulse length in samples becomes one Pulse in T-states.
    ''' </summary>
    Private Shared Sub AddCswRecording(segments As List(Of TapeSegment), payload As Byte())
        If payload.Length < 14 Then
            Throw New InvalidDataException("TZX CSW block is incomplete.")
        End If

        Dim remainingLength As Integer = CInt(ReadUInt32(payload, 0))
        If payload.Length <> 4 + remainingLength Then
            Throw New InvalidDataException("TZX CSW block length is invalid.")
        End If

        Dim pauseMs As Integer = ReadUInt16(payload, 4)
        Dim sampleRate As Integer = ReadUInt24(payload, 6)
        Dim compressionType As Byte = payload(9)
        Dim storedPulseCount As Integer = CInt(ReadUInt32(payload, 10))
        If sampleRate <= 0 Then
            Throw New InvalidDataException("TZX CSW sample rate must be greater than zero.")
        End If

        ' The 10 fixed bytes after the length field come before the pulse data.
        Dim compressedLength As Integer = remainingLength - 10
        If compressedLength < 0 Then
            Throw New InvalidDataException("TZX CSW data length is invalid.")
        End If

        Dim compressed As Byte() = CopyBytes(payload, 14, compressedLength)
        Dim encoded As Byte() = compressed
        ' Type 2 is zlib-compressed and is inflated with ZLibStream. Type 1 is used as stored. Any
        ' other type throws.
        If compressionType = 2 Then
            Using encodedStream As New MemoryStream(compressed, False)
                Using inflater As New ZLibStream(encodedStream, CompressionMode.Decompress)
                    Using decodedStream As New MemoryStream()
                        inflater.CopyTo(decodedStream)
                        encoded = decodedStream.ToArray()
                    End Using
                End Using
            End Using
        ElseIf compressionType <> 1 Then
            Throw New NotSupportedException($"TZX CSW compression type {compressionType.ToString()} is not supported.")
        End If

        Dim encodedIndex As Integer = 0
        Dim decodedPulseCount As Integer = 0
        ' Run-length coding: a non-zero byte is a pulse length in samples. A zero byte is followed
        ' by a 4-byte little-endian length for longer pulses.
        While encodedIndex < encoded.Length
            Dim rawDuration As UInteger
            Dim pulseLength As Byte = encoded(encodedIndex)
            encodedIndex += 1

            If pulseLength <> 0 Then
                rawDuration = pulseLength
            Else
                If encodedIndex + 4 > encoded.Length Then
                    Throw New InvalidDataException("TZX CSW RLE stream is truncated.")
                End If

                rawDuration = ReadUInt32(encoded, encodedIndex)
                encodedIndex += 4
            End If

            If rawDuration = 0 Then
                Throw New InvalidDataException("TZX CSW pulse length cannot be zero.")
            End If

            ' Converts samples to T-states at 3,500,000 per second, rounded to nearest. For
            ' example, 10 samples at 44100 Hz: (35,000,000 + 22,050) \ 44100 = 794.
            Dim tStateCount As Long = ((CLng(rawDuration) * 3500000L) + (sampleRate \ 2)) \ sampleRate
            ' Very short pulses at high sample rates are clamped to 1 T-state, so no pulse is
            ' lost; AddPulse drops any length of zero.
            If tStateCount <= 0 Then tStateCount = 1
            AddPulse(segments, tStateCount)
            decodedPulseCount += 1
        End While

        ' A stored count of 0 skips this check. Any other value must equal the number of pulses
        ' decoded.
        If storedPulseCount <> 0 AndAlso storedPulseCount <> decodedPulseCount Then
            Throw New InvalidDataException($"TZX CSW pulse count mismatch. Expected {storedPulseCount.ToString()}, decoded {decodedPulseCount.ToString()}.")
        End If

        If pauseMs > 0 Then AddPause(segments, CLng(pauseMs) * 3500)
    End Sub

    ''' <summary>
    ''' Generalized data: a pilot section and a data section. Each section has a table of symbols (a
    ''' flag byte plus a fixed number of 2-byte pulse lengths) and a stream that selects symbols.
    ''' Pilot entries are a symbol byte plus a 2-byte repeat count; data symbols are packed as
    ''' fixed-width bit fields.
    ''' </summary>
    Private Shared Sub AddGeneralizedData(segments As List(Of TapeSegment), payload As Byte())
        If payload.Length < 18 Then
            Throw New InvalidDataException("TZX generalized-data block is incomplete.")
        End If

        Dim blockLength As Integer = CInt(ReadUInt32(payload, 0))
        If payload.Length <> 4 + blockLength Then
            Throw New InvalidDataException("TZX generalized-data block length is invalid.")
        End If

        Dim pauseMs As Integer = ReadUInt16(payload, 4)
        Dim totalPilotSymbols As Integer = CInt(ReadUInt32(payload, 6))
        Dim pilotPulseCount As Integer = payload(10)
        Dim pilotSymbolCount As Integer = payload(11)
        ' An alphabet-size byte of 0 means 256 symbols, both here and for the data alphabet.
        If pilotSymbolCount = 0 Then pilotSymbolCount = 256
        Dim totalDataSymbols As Integer = CInt(ReadUInt32(payload, 12))
        Dim dataPulseCount As Integer = payload(16)
        Dim dataSymbolCount As Integer = payload(17)
        If dataSymbolCount = 0 Then dataSymbolCount = 256
        Dim offset As Integer = 18

        Dim pilotFlags As Byte() = Nothing
        Dim pilotPulses As Integer()() = Nothing
        ' A section whose symbol total is zero is skipped entirely, and its table is not read.
        If totalPilotSymbols > 0 Then
            pilotFlags = New Byte(pilotSymbolCount - 1) {}
            pilotPulses = New Integer(pilotSymbolCount - 1)() {}
            If pilotPulseCount <= 0 Then
                Throw New InvalidDataException("TZX generalized-data block has an invalid pilot pulse width.")
            End If

            For symbolIndex As Integer = 0 To pilotSymbolCount - 1
                EnsurePayloadLengthRaw(payload, offset, 1 + (2 * pilotPulseCount), "TZX generalized pilot symbol table")
                pilotFlags(symbolIndex) = payload(offset)
                offset += 1
                pilotPulses(symbolIndex) = New Integer(pilotPulseCount - 1) {}
                For pulseIndex As Integer = 0 To pilotPulseCount - 1
                    pilotPulses(symbolIndex)(pulseIndex) = ReadUInt16(payload, offset)
                    offset += 2
                Next
            Next

            ' Each pilot stream entry is 3 bytes: the symbol index and how many times to repeat
            ' it.
            For pilotBlockIndex As Integer = 0 To totalPilotSymbols - 1
                EnsurePayloadLengthRaw(payload, offset, 3, "TZX generalized pilot stream")
                Dim symbolIndex As Integer = payload(offset)
                Dim repeats As Integer = ReadUInt16(payload, offset + 1)
                offset += 3

                If symbolIndex < 0 OrElse symbolIndex >= pilotSymbolCount Then
                    Throw New InvalidDataException("TZX generalized pilot symbol is out of range.")
                End If

                For repeat As Integer = 1 To repeats
                    AddGeneralizedSymbol(segments, pilotFlags(symbolIndex), pilotPulses(symbolIndex))
                Next
            Next
        End If

        Dim dataFlags As Byte() = Nothing
        Dim dataPulses As Integer()() = Nothing
        If totalDataSymbols > 0 Then
            dataFlags = New Byte(dataSymbolCount - 1) {}
            dataPulses = New Integer(dataSymbolCount - 1)() {}
            If dataPulseCount <= 0 Then
                Throw New InvalidDataException("TZX generalized-data block has an invalid data pulse width.")
            End If

            For symbolIndex As Integer = 0 To dataSymbolCount - 1
                EnsurePayloadLengthRaw(payload, offset, 1 + (2 * dataPulseCount), "TZX generalized data symbol table")
                dataFlags(symbolIndex) = payload(offset)
                offset += 1
                dataPulses(symbolIndex) = New Integer(dataPulseCount - 1) {}
                For pulseIndex As Integer = 0 To dataPulseCount - 1
                    dataPulses(symbolIndex)(pulseIndex) = ReadUInt16(payload, offset)
                    offset += 2
                Next
            Next

            ' Field width is the smallest bit count that can index the alphabet. A one-symbol
            ' alphabet gives 0 bits and is rejected.
            Dim symbolBits As Integer = BitsRequired(dataSymbolCount)
            If symbolBits <= 0 Then
                Throw New InvalidDataException("TZX generalized data alphabet is invalid.")
            End If

            ' Bytes needed for the packed stream, rounded up. For example, 2-bit symbols × 10 = 20
            ' bits, which needs 3 bytes.
            Dim streamBytes As Integer = ((symbolBits * totalDataSymbols) + 7) \ 8
            EnsurePayloadLengthRaw(payload, offset, streamBytes, "TZX generalized data stream")
            Dim bitPosition As Integer = 0
            ' Symbols are read most significant bit first and may span byte boundaries, since
            ' bitPosition runs across the whole stream.
            For dataIndex As Integer = 0 To totalDataSymbols - 1
                Dim symbolIndex As Integer = 0
                For bitOffset As Integer = 0 To symbolBits - 1
                    Dim byteIndex As Integer = offset + (bitPosition \ 8)
                    Dim bitIndex As Integer = 7 - (bitPosition And 7)
                    Dim bit As Integer = If((payload(byteIndex) And (1 << bitIndex)) <> 0, 1, 0)
                    symbolIndex = (symbolIndex << 1) Or bit
                    bitPosition += 1
                Next

                If symbolIndex < 0 OrElse symbolIndex >= dataSymbolCount Then
                    Throw New InvalidDataException("TZX generalized data symbol is out of range.")
                End If

                AddGeneralizedSymbol(segments, dataFlags(symbolIndex), dataPulses(symbolIndex))
            Next
        End If

        If pauseMs > 0 Then AddPause(segments, CLng(pauseMs) * 3500)
    End Sub

    ''' <summary>
    ''' Returns the number of bits needed for values 0 to value − 1: 2 → 1, 4 → 2, 5 → 3, 256 → 8.
    ''' Values of 1 or less return 0.
    ''' </summary>
    Private Shared Function BitsRequired(value As Integer) As Integer
        If value <= 1 Then Return 0

        Dim bits As Integer = 0
        Dim v As Integer = value - 1
        While v > 0
            bits += 1
            v >>= 1
        End While
        Return bits
    End Function

    ''' <summary>
    ''' The low two flag bits set the level before the symbol's pulses. 0 toggles it, 1 leaves it
    ''' unchanged, 2 forces it low and 3 forces it high. Each pulse then ends with a toggle.
    ''' </summary>
    Private Shared Sub AddGeneralizedSymbol(
        segments As List(Of TapeSegment),
        flags As Byte,
        pulses As Integer())

        Select Case flags And &H3
            Case 0
                AddToggle(segments)
            Case 2
                AddSetLevel(segments, False)
            Case 3
                AddSetLevel(segments, True)
        End Select

        ' Pulse lists are fixed width, so a zero entry ends the symbol early; later entries are
        ' ignored.
        If pulses Is Nothing Then Return
        For Each pulse As Integer In pulses
            If pulse <= 0 Then Exit For
            AddPulse(segments, pulse)
        Next
    End Sub

    ''' <summary>
    ''' Shared ROM-style layout for standard and turbo blocks: pilot tone, two sync pulses, two
    ''' pulses per data bit, then the optional pause. An empty block emits only the pause.
    ''' </summary>
    Private Shared Sub AddTapeDataWaveform(
        segments As List(Of TapeSegment),
        block As Byte(),
        pilotPulse As Integer,
        sync1Pulse As Integer,
        sync2Pulse As Integer,
        zeroPulse As Integer,
        onePulse As Integer,
        pilotCount As Integer,
        pauseMs As Integer,
        usedBits As Integer)

        If block.Length = 0 Then
            If pauseMs > 0 Then AddPause(segments, CLng(pauseMs) * 3500)
            Return
        End If

        For pilot As Integer = 1 To pilotCount
            AddPulse(segments, pilotPulse)
        Next

        AddPulse(segments, sync1Pulse)
        AddPulse(segments, sync2Pulse)

        AddDataBits(segments, block, 0, block.Length, usedBits, zeroPulse, onePulse)

        If pauseMs > 0 Then AddPause(segments, CLng(pauseMs) * 3500)
    End Sub

    ''' <summary>
    ''' Emits bits most significant first, two equal pulses per bit: one-length for set bits,
    ''' zero-length for clear bits. Only the last byte is shortened to usedBits.
    ''' </summary>
    Private Shared Sub AddDataBits(
        segments As List(Of TapeSegment),
        data As Byte(),
        dataOffset As Integer,
        byteCount As Integer,
        usedBits As Integer,
        zeroPulse As Integer,
        onePulse As Integer)

        If byteCount <= 0 Then Return

        For byteIndex As Integer = 0 To byteCount - 1
            Dim value As Byte = data(dataOffset + byteIndex)
            Dim bitsInByte As Integer = If(byteIndex = byteCount - 1, usedBits, 8)

            ' For the last byte, bitsInByte of 3 plays bits 7, 6 and 5. Other bytes play 7 down to
            ' 0.
            For bit As Integer = 7 To 8 - bitsInByte Step -1
                Dim pulse As Integer = If((value And (1 << bit)) <> 0, onePulse, zeroPulse)

                AddPulse(segments, pulse)
                AddPulse(segments, pulse)
            Next
        Next
    End Sub

    ''' <summary>
    ''' The 4-byte length here counts itself and must equal payload.Length. Output order:
    ''' headerCount pilot pulses, two sync pulses, data as pulse pairs, then each non-zero trailing
    ''' pulse. After that come lastMarker pulses of firstMarker length, then the pause.
    ''' </summary>
    Private Shared Sub AddDeprecatedC64RomBlock(segments As List(Of TapeSegment), payload As Byte())
        If payload.Length < 40 Then
            Throw New InvalidDataException("TZX C64 ROM block is incomplete.")
        End If

        Dim blockLength As Integer = CInt(ReadUInt32(payload, 0))
        If payload.Length <> blockLength Then
            Throw New InvalidDataException("TZX C64 ROM block length is invalid.")
        End If

        Dim headerPulse As Integer = ReadUInt16(payload, 4)
        Dim headerCount As Integer = ReadUInt16(payload, 6)
        Dim syncFirst As Integer = ReadUInt16(payload, 8)
        Dim syncSecond As Integer = ReadUInt16(payload, 10)
        Dim zero1 As Integer = ReadUInt16(payload, 12)
        Dim zero2 As Integer = ReadUInt16(payload, 14)
        Dim one1 As Integer = ReadUInt16(payload, 16)
        Dim one2 As Integer = ReadUInt16(payload, 18)
        Dim leadOut As Integer = ReadUInt16(payload, 21)
        Dim parityOne As Integer = ReadUInt16(payload, 23)
        Dim parityZero As Integer = ReadUInt16(payload, 25)
        Dim markerPulse As Integer = ReadUInt16(payload, 27)
        Dim firstMarker As Integer = ReadUInt16(payload, 29)
        Dim lastMarker As Integer = ReadUInt16(payload, 31)
        Dim lastBits As Integer = payload(33)
        Dim pauseMs As Integer = ReadUInt16(payload, 35)
        Dim dataLength As Integer = ReadUInt24(payload, 37)

        ' Data starts at payload offset 40 and must fit within the payload.
        EnsurePayloadLengthRaw(payload, 40, dataLength, "TZX C64 ROM data")

        For pilot As Integer = 1 To headerCount
            AddPulse(segments, headerPulse)
        Next

        AddPulse(segments, syncFirst)
        AddPulse(segments, syncSecond)

        AddPairedData(segments, payload, 40, dataLength, lastBits, zero1, zero2, one1, one2)

        If leadOut > 0 Then AddPulse(segments, leadOut)
        If parityOne > 0 Then AddPulse(segments, parityOne)
        If parityZero > 0 Then AddPulse(segments, parityZero)
        If markerPulse > 0 Then AddPulse(segments, markerPulse)

        For lastMarkerIndex As Integer = 1 To lastMarker
            AddPulse(segments, firstMarker)
        Next

        If pauseMs > 0 Then AddPause(segments, CLng(pauseMs) * 3500)
    End Sub

    ''' <summary>
    ''' Emits syncCount copies of the sync byte, then the data bytes, then trailerCount copies of
    ''' the trailer byte. All bytes go through AddC64DataBytes with the same extra-bit settings, and
    ''' the pause comes last.
    ''' </summary>
    Private Shared Sub AddDeprecatedC64TurboBlock(segments As List(Of TapeSegment), payload As Byte())
        If payload.Length < 19 Then
            Throw New InvalidDataException("TZX C64 turbo block is incomplete.")
        End If

        Dim blockLength As Integer = CInt(ReadUInt32(payload, 0))
        If payload.Length <> blockLength Then
            Throw New InvalidDataException("TZX C64 turbo block length is invalid.")
        End If

        Dim pulseLength As Integer = ReadUInt16(payload, 4)
        Dim headerCount As Integer = ReadUInt16(payload, 6)
        Dim headerByte As Byte = payload(8)
        Dim syncCount As Integer = ReadUInt16(payload, 9)
        Dim syncByte As Byte = payload(11)
        Dim lastBits As Integer = payload(12)
        Dim additionalBitStop As Byte = payload(13)
        Dim trailerCount As Integer = ReadUInt16(payload, 14)
        Dim trailerByte As Byte = payload(16)
        Dim pauseMs As Integer = ReadUInt16(payload, 17)
        Dim dataLength As Integer = ReadUInt24(payload, 19)

        EnsurePayloadLengthRaw(payload, 22, dataLength, "TZX C64 turbo data")

        For header As Integer = 1 To syncCount
            AddPairedByte(segments, syncByte, pulseLength, headerCount, 8)
        Next

        AddC64DataBytes(segments, payload, 22, dataLength, lastBits, pulseLength, headerCount, headerByte, additionalBitStop)

        For trailer As Integer = 1 To trailerCount
            AddC64DataBytes(segments, New Byte() {trailerByte}, 0, 1, 8, pulseLength, headerCount, headerByte, additionalBitStop)
        Next

        If pauseMs > 0 Then AddPause(segments, CLng(pauseMs) * 3500)
    End Sub

    ''' <summary>
    ''' Like AddDataBits, but a bit uses two pulses that can differ in length: zero1 then zero2, or
    ''' one1 then one2.
    ''' </summary>
    Private Shared Sub AddPairedData(
        segments As List(Of TapeSegment),
        data As Byte(),
        offset As Integer,
        length As Integer,
        usedBits As Integer,
        zero1 As Integer,
        zero2 As Integer,
        one1 As Integer,
        one2 As Integer)

        For byteIndex As Integer = 0 To length - 1
            Dim value As Byte = data(offset + byteIndex)
            Dim bitsInByte As Integer = If(byteIndex = length - 1, usedBits, 8)

            For bit As Integer = 7 To 8 - bitsInByte Step -1
                If (value And (1 << bit)) <> 0 Then
                    AddPulse(segments, one1)
                    AddPulse(segments, one2)
                Else
                    AddPulse(segments, zero1)
                    AddPulse(segments, zero2)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Emits one byte, most significant bit first, with two equal pulses per bit and only the top
    ''' usedBits bits.
    ''' </summary>
    Private Shared Sub AddPairedByte(
        segments As List(Of TapeSegment),
        value As Byte,
        zeroPulse As Integer,
        onePulse As Integer,
        usedBits As Integer)

        For bit As Integer = 7 To 8 - usedBits Step -1
            Dim pulse As Integer = If((value And (1 << bit)) <> 0, onePulse, zeroPulse)
            AddPulse(segments, pulse)
            AddPulse(segments, pulse)
        Next
    End Sub

    ''' <summary>
    ''' Writes each byte with AddPairedByte and adds extra bits around it. Only the last byte is cut
    ''' to usedBits.
    ''' </summary>
    Private Shared Sub AddC64DataBytes(
        segments As List(Of TapeSegment),
        data As Byte(),
        offset As Integer,
        length As Integer,
        usedBits As Integer,
        zeroPulse As Integer,
        onePulse As Integer,
        additional As Byte,
        general As Byte)

        ' Bits 0–1 give how many extra bits (0–3) to add per byte. Bit 2 clear puts them before
        ' the byte and set puts them after. Bit 3 is the value of those bits.
        Dim extendedCount As Integer = additional And &H3
        Dim before As Boolean = (additional And &H4) = 0
        Dim firstBit As Boolean = (additional And &H8) <> 0

        For i As Integer = 0 To length - 1
            If extendedCount > 0 AndAlso before Then
                AddAdditionalBits(segments, firstBit, extendedCount, zeroPulse, onePulse)
            End If

            AddPairedByte(segments, data(offset + i), zeroPulse, onePulse, If(i = length - 1, usedBits, 8))

            If extendedCount > 0 AndAlso Not before Then
                AddAdditionalBits(segments, firstBit, extendedCount, zeroPulse, onePulse)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Emits count identical bits, each as two equal pulses.
    ''' </summary>
    Private Shared Sub AddAdditionalBits(
        segments As List(Of TapeSegment),
        value As Boolean,
        count As Integer,
        zeroPulse As Integer,
        onePulse As Integer)

        Dim pulse As Integer = If(value, onePulse, zeroPulse)
        For i As Integer = 1 To count
            AddPulse(segments, pulse)
            AddPulse(segments, pulse)
        Next
    End Sub

    ''' <summary>
    ''' Non-positive lengths are dropped here, so callers can pass unused zero fields without
    ''' special cases.
    ''' </summary>
    Private Shared Sub AddPulse(segments As List(Of TapeSegment), duration As Long)
        If duration <= 0 Then Return
        segments.Add(New TapeSegment() With {.Duration = duration, .Mode = SegmentMode.Pulse})
    End Sub

    Private Shared Sub AddHold(segments As List(Of TapeSegment), duration As Long)
        If duration <= 0 Then Return
        segments.Add(New TapeSegment() With {.Duration = duration, .Mode = SegmentMode.Hold})
    End Sub

    ''' <summary>
    ''' Callers convert milliseconds to T-states before calling, at 3500 per ms.
    ''' </summary>
    Private Shared Sub AddPause(segments As List(Of TapeSegment), duration As Long)
        If duration <= 0 Then Return
        segments.Add(New TapeSegment() With {.Duration = duration, .Mode = SegmentMode.Pause})
    End Sub

    ''' <summary>
    ''' Level steps always have zero length and are applied as soon as playback enters them.
    ''' </summary>
    Private Shared Sub AddSetLevel(segments As List(Of TapeSegment), level As Boolean)
        segments.Add(New TapeSegment() With {.Duration = 0, .Mode = SegmentMode.SetLevel, .Level = level})
    End Sub

    Private Shared Sub AddToggle(segments As List(Of TapeSegment))
        segments.Add(New TapeSegment() With {.Duration = 0, .Mode = SegmentMode.Toggle})
    End Sub

    Private Shared Sub AddStopTape(segments As List(Of TapeSegment))
        segments.Add(New TapeSegment() With {.Duration = 0, .Mode = SegmentMode.StopTape})
    End Sub

    Private Shared Sub AddStopTape48KOnly(segments As List(Of TapeSegment))
        segments.Add(New TapeSegment() With {.Duration = 0, .Mode = SegmentMode.StopTape48KOnly})
    End Sub

    ''' <summary>
    ''' Rewinds both cursors and clears the run's timing reference. It then enters the first segment
    ''' so leading zero-length steps take effect at once. Callers must hold the lock and set
    ''' _playing themselves.
    ''' </summary>
    Private Sub ResetPositionLocked()
        _segmentIndex = 0
        _earLevel = False
        _lastTState = -1
        _startTState = -1
        _transportPosition = 0
        _nextBlockIndex = 0
        ' The first segment is loaded here directly; EnterCurrentSegmentLocked rereads it whenever
        ' it has zero length.
        _segmentRemaining = If(_segments.Count > 0, Math.Max(0, _segments(0).Duration), 0)
        EnterCurrentSegmentLocked()
    End Sub

    ''' <summary>
    ''' Applies and steps past zero-length segments until it reaches one with time left, a stop, or
    ''' the end. When it returns, _segmentRemaining belongs to _segmentIndex unless playback has
    ''' stopped.
    ''' </summary>
    Private Sub EnterCurrentSegmentLocked()
        Dim zeroDurationSteps As Integer = 0

        While _segmentIndex < _segments.Count
            zeroDurationSteps += 1
            ' Only zero-length steps are walked here, so a long run means a cycle of Branch
            ' segments. With 10 segments, the 19th step throws.
            If zeroDurationSteps > _segments.Count + 8 Then
                Throw New InvalidDataException("Tape segment stream contains an invalid zero-duration cycle.")
            End If

            Dim segment As TapeSegment = _segments(_segmentIndex)

            Select Case segment.Mode
                Case SegmentMode.SetLevel
                    _earLevel = segment.Level
                    ' Zero-length level changes happen at the last advance time. A stopped
                    ' transport records them at time 0.
                    If segment.Duration <= 0 Then
                        RecordTapeAudioTransitionLocked(Math.Max(0, _lastTState), _earLevel)
                    End If
                Case SegmentMode.Toggle
                    _earLevel = Not _earLevel
                    If segment.Duration <= 0 Then
                        RecordTapeAudioTransitionLocked(Math.Max(0, _lastTState), _earLevel)
                    End If
                ' The target is checked at playback time, and Continue While re-examines the
                ' target segment without stepping past it.
                Case SegmentMode.Branch
                    If segment.TargetSegmentIndex < 0 OrElse segment.TargetSegmentIndex >= _segments.Count Then
                        Throw New InvalidDataException("TZX playback branch points outside the waveform.")
                    End If
                    _segmentIndex = segment.TargetSegmentIndex
                    Continue While
                Case SegmentMode.StopTape, SegmentMode.StopTape48KOnly
                    ' With 48K stop mode off, this marker falls through and is skipped like any
                    ' zero-length step.
                    If segment.Mode = SegmentMode.StopTape48KOnly AndAlso Not _stop48KMode Then
                        Exit Select
                    End If
                    ' The final waveform level remains on tape. A ZX Spectrum stop
                    ' command halts playback but does not replace the final level by
                    ' looping it back to the other level, which would invent an edge.
                    _playing = False
                    _lastTState = -1
                    _segmentRemaining = 0
                    _segmentIndex += 1
                    Return
            End Select

            ' Zero-length waveform edges are immediately consumable and must not
            ' be counted against the time slice.
            _segmentRemaining = Math.Max(0, segment.Duration)
            If _segmentRemaining > 0 Then Return

            ' Stepping past a zero-length segment. Reaching the end here stops playback without
            ' the forced low edge that AdvanceToPositionLocked records at the tape's end.
            _segmentIndex += 1
            If _segmentIndex < _segments.Count Then
                _segmentRemaining = Math.Max(0, _segments(_segmentIndex).Duration)
            Else
                _segmentRemaining = 0
                _playing = False
                _lastTState = -1
                Return
            End If
        End While
    End Sub

    ''' <summary>
    ''' Drops the tape entirely; afterwards IsLoaded is false and peek and consume return nothing.
    ''' </summary>
    Public Sub TapeEject()
        SyncLock _syncRoot
            _segments.Clear()
            _blocks.Clear()
            _loaded = False
            _playing = False
            _isTzx = False
            _fileName = ""
            _blockCount = 0
            _tapeAudioTransitions.Clear()
            ResetPositionLocked()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Rewinds and stops but keeps the loaded tape, including the fast-load cursor reset to the
    ''' first block.
    ''' </summary>
    Public Sub TapeReset()
        SyncLock _syncRoot
            _playing = False
            _tapeAudioTransitions.Clear()
            ResetPositionLocked()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Has no effect for TAP files, empty tapes or a transport that is already running. Starting
    ''' clears queued edges and rebases time so playback continues from the saved position.
    ''' </summary>
    Public Sub TapeStart(tState As Long)
        SyncLock _syncRoot
            If Not _isTzx OrElse Not _loaded OrElse _segments.Count = 0 Then Return
            If _playing Then Return

            _playing = True
            _tapeAudioTransitions.Clear()
            _lastTState = tState
            ' Example: paused at tape position 50,000 and restarted at T-state 1,000,000. The base
            ' becomes 950,000, so T-state 1,000,100 maps to position 50,100.
            _startTState = tState - _transportPosition
            EnterCurrentSegmentLocked()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Stops without advancing to the current time first, so the position stays where the last
    ''' advance left it. TapePause advances before stopping.
    ''' </summary>
    Public Sub TapeStop()
        SyncLock _syncRoot
            _playing = False
            _lastTState = -1
        End SyncLock
    End Sub

    ''' <summary>
    ''' Catches the waveform up to tState before stopping, so a later TapeStart resumes from exactly
    ''' this moment.
    ''' </summary>
    Public Sub TapePause(tState As Long)
        SyncLock _syncRoot
            If Not _loaded OrElse Not _isTzx OrElse Not _playing Then Return

            If _startTState < 0 Then _startTState = tState - _transportPosition

            Dim targetPosition As Long = Math.Max(0, tState - _startTState)
            AdvanceToPositionLocked(targetPosition, tState)
            _playing = False
            _lastTState = -1
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns the stored array itself, not a copy. It works for TAP and TZX alike and does not
    ''' touch the waveform position.
    ''' </summary>
    Public Function TapePeekNextBlock() As Byte()
        SyncLock _syncRoot
            If Not _loaded OrElse _nextBlockIndex >= _blocks.Count Then Return Nothing
            Return _blocks(_nextBlockIndex)
        End SyncLock
    End Function

    ''' <summary>
    ''' Consuming past the last block returns False and leaves the cursor unchanged.
    ''' </summary>
    Public Function TapeConsumeNextBlock() As Boolean
        SyncLock _syncRoot
            If Not _loaded OrElse _nextBlockIndex >= _blocks.Count Then Return False
            _nextBlockIndex += 1
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns a copy of the first stored block that is exactly 6914 bytes long with flag 0xFF.
    ''' Blocks are searched in load order, which for TZX is unrolled playback order.
    ''' </summary>
    Public Function TapeGetFirstScreenBlockForScreenshot() As Byte()
        SyncLock _syncRoot
            If Not _loaded Then Return Nothing

            For Each block As Byte() In _blocks
                If block IsNot Nothing AndAlso block.Length = 6914 AndAlso block(0) = &HFF Then
                    Return CopyBytes(block, 0, block.Length)
                End If
            Next

            Return Nothing
        End SyncLock
    End Function

    ''' <summary>
    ''' Needs no loaded tape. It parses the file and scans blocks in file order, not control-flow
    ''' order. Only standard, turbo and pure-data blocks count, each with its data at its own
    ''' payload offset.
    ''' </summary>
    Public Shared Function GetFirstScreenBlockFromTzxFile(filename As String) As Byte()
        If String.IsNullOrWhiteSpace(filename) Then
            Throw New ArgumentException("A TZX filename must be supplied.", NameOf(filename))
        End If

        Dim data As Byte() = File.ReadAllBytes(filename)
        If data.Length < TzxHeaderLength OrElse
                Encoding.ASCII.GetString(data, 0, 7) <> "ZXTape!" OrElse
                data(7) <> &H1A Then
            Throw New InvalidDataException("The file is not a valid TZX tape image.")
        End If

        Dim major As Integer = data(8)
        Dim minor As Integer = data(9)
        If major > 1 Then
            Throw New NotSupportedException($"TZX major version {major.ToString()}.{minor.ToString("00")} is newer than the supported v1.x format.")
        End If

        Dim tzxBlocks As List(Of TzxBlock) = ParseTzxBlocks(data)
        For Each block As TzxBlock In tzxBlocks
            If block.Payload Is Nothing Then Continue For

            Dim dataOffset As Integer
            Select Case block.Id
                Case &H10
                    dataOffset = 4
                Case &H11
                    dataOffset = 18
                Case &H14
                    dataOffset = TzxHeaderLength
                Case Else
                    Continue For
            End Select

            ' The data must be exactly 6914 bytes starting with 0xFF. Longer or shorter blocks are
            ' skipped.
            If block.Payload.Length - dataOffset = 6914 AndAlso block.Payload(dataOffset) = &HFF Then
                Dim image(6913) As Byte
                Buffer.BlockCopy(block.Payload, dataOffset, image, 0, image.Length)
                Return image
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Starts playback only if it is not already running, because TapeStart returns early while
    ''' playing.
    ''' </summary>
    Public Sub TapeEnsurePlaying(tState As Long)
        TapeStart(tState)
    End Sub

    ''' <summary>
    ''' Reads the level as last computed. Unlike TapeGetEarLevel, it never advances the tape.
    ''' </summary>
    Public Function TapeGetAudioState() As Boolean
        SyncLock _syncRoot
            Return _earLevel
        End SyncLock
    End Function

    ''' <summary>
    ''' Hands over the edges queued since the last call and empties the queue. Edges come out in
    ''' rising T-state order.
    ''' </summary>
    Public Function TapeGetAudioTransitionsAndClear() As SpectrumTapeAudioTransition()
        SyncLock _syncRoot
            Dim transitions As SpectrumTapeAudioTransition() = _tapeAudioTransitions.ToArray()
            _tapeAudioTransitions.Clear()
            Return transitions
        End SyncLock
    End Function

    ''' <summary>
    ''' Keeps the buffer ordered by T-state. An edge earlier than the last one is dropped. An edge
    ''' at the same T-state replaces the last one, so several steps at one instant leave a single
    ''' final level.
    ''' </summary>
    Private Sub RecordTapeAudioTransitionLocked(tState As Long, state As Boolean)
        If Not _tapeAudioEnabled Then Return

        If _tapeAudioTransitions.Count > 0 Then
            Dim previous As SpectrumTapeAudioTransition = _tapeAudioTransitions(_tapeAudioTransitions.Count - 1)
            If tState < previous.TState Then
                Return
            End If
            If tState = previous.TState Then
                _tapeAudioTransitions(_tapeAudioTransitions.Count - 1) = New SpectrumTapeAudioTransition(tState, state)
                Return
            End If
        End If

        ' When full, the oldest edge is discarded so the newest timing survives.
        If _tapeAudioTransitions.Count >= TapeAudioTransitionLimit Then
            _tapeAudioTransitions.RemoveAt(0)
        End If
        _tapeAudioTransitions.Add(New SpectrumTapeAudioTransition(tState, state))
    End Sub

    ''' <summary>
    ''' Moves the waveform forward to the emulator's current T-state. Calls with tState below the
    ''' last position leave the tape where it is.
    ''' </summary>
    Public Sub TapeAdvanceTo(tState As Long)
        SyncLock _syncRoot
            If Not _loaded OrElse Not _isTzx OrElse Not _playing Then Return

            If _startTState < 0 Then _startTState = tState - _transportPosition
            Dim targetPosition As Long = Math.Max(0, tState - _startTState)
            AdvanceToPositionLocked(targetPosition, tState)
            _lastTState = tState
        End SyncLock
    End Sub

    ''' <summary>
    ''' Advances to tState and returns the level there. When stopped, it returns the held level
    ''' without moving; with no TZX loaded, it returns False.
    ''' </summary>
    Public Function TapeGetEarLevel(tState As Long) As Boolean
        SyncLock _syncRoot
            If Not _loaded OrElse Not _isTzx OrElse _segments.Count = 0 Then Return False
            If Not _playing Then Return _earLevel

            If _startTState < 0 Then _startTState = tState - _transportPosition

            Dim targetPosition As Long = Math.Max(0, tState - _startTState)
            AdvanceToPositionLocked(targetPosition, tState)
            _lastTState = tState
            Return _earLevel
        End SyncLock
    End Function

    ''' <summary>
    ''' Consumes targetPosition − _transportPosition T-states across segments, applying each
    ''' completed segment's effect. Edges are stamped with the absolute T-state at which their
    ''' segment ended. Backward targets are clamped, so the tape never rewinds.
    ''' </summary>
    Private Sub AdvanceToPositionLocked(targetPosition As Long, tState As Long)
        If targetPosition < _transportPosition Then
            targetPosition = _transportPosition
        End If

        ' The position is committed first. If playback stops partway through, the rest of the time
        ' counts as passed with no further edges.
        Dim remainingTStates As Long = targetPosition - _transportPosition
        _transportPosition = targetPosition

        While _segmentIndex < _segments.Count AndAlso _playing
            ' Zero means the segment was never entered or just ended. Entering may apply level
            ' steps, stop the tape or reach the end.
            If _segmentRemaining <= 0 Then
                EnterCurrentSegmentLocked()
                If Not _playing OrElse _segmentIndex >= _segments.Count Then Exit While
            End If

            ' Not enough time left to finish the segment, so only the time is taken from it.
            If remainingTStates < _segmentRemaining Then
                _segmentRemaining -= remainingTStates
                Return
            End If

            ' After this subtraction, tState - remainingTStates is the moment the segment ended.
            ' Example: at tState 10,000 with 500 T-states to spend and a 200 T-state pulse, the
            ' edge is stamped 9,700.
            remainingTStates -= _segmentRemaining
            Dim completedSegmentIndex As Integer = _segmentIndex
            Dim completedSegment As TapeSegment = _segments(completedSegmentIndex)
            _segmentIndex += 1

            Select Case completedSegment.Mode
                Case SegmentMode.Pulse
                    _earLevel = Not _earLevel
                    RecordTapeAudioTransitionLocked(tState - remainingTStates, _earLevel)
                Case SegmentMode.Hold, SegmentMode.Pause
                    ' A hold or pause consumes time but does not create a new EAR edge.
                Case SegmentMode.SetLevel
                    _earLevel = completedSegment.Level
                    RecordTapeAudioTransitionLocked(tState - remainingTStates, _earLevel)
                Case SegmentMode.StopTape, SegmentMode.StopTape48KOnly
                    If completedSegment.Mode = SegmentMode.StopTape48KOnly AndAlso Not _stop48KMode Then
                        Exit Select
                    End If
                    ' The final waveform level remains on tape. A ZX Spectrum stop
                    ' command halts playback but does not replace the final level by
                    ' looping it back to the other level, which would invent an edge.
                    _segmentRemaining = 0
                    _playing = False
                    _lastTState = -1
                    Return
            End Select

            ' Running off the end drops the EAR level low and records that edge, so the input does
            ' not stay high after the tape ends.
            If _segmentIndex >= _segments.Count Then
                _segmentRemaining = 0
                _earLevel = False
                RecordTapeAudioTransitionLocked(tState - remainingTStates, _earLevel)
                _playing = False
                _lastTState = -1
                Return
            End If

            ' Loads the next segment's length before entering it. Entering then applies any
            ' zero-length steps that follow.
            _segmentRemaining = Math.Max(0, _segments(_segmentIndex).Duration)
            EnterCurrentSegmentLocked()
        End While
    End Sub

    ''' <summary>
    ''' Guards reads from a block payload; a missing payload counts as too short.
    ''' </summary>
    Private Shared Sub EnsurePayloadLength(block As TzxBlock, minimumLength As Integer)
        If block.Payload Is Nothing OrElse block.Payload.Length < minimumLength Then
            Throw New InvalidDataException($"TZX block 0x{block.Id.ToString("X2")} is truncated.")
        End If
    End Sub

    ''' <summary>
    ''' Same bounds test as EnsureRaw, but the message is chosen by the caller. Writing offset &gt;
    ''' data.Length - length avoids overflow of offset + length.
    ''' </summary>
    Private Shared Sub EnsurePayloadLengthRaw(
        data As Byte(),
        offset As Integer,
        length As Integer,
        description As String)

        If offset < 0 OrElse length < 0 OrElse offset > data.Length - length Then
            Throw New InvalidDataException($"{description} is truncated.")
        End If
    End Sub

    Private Shared Sub EnsureRaw(data As Byte(), offset As Integer, length As Integer)
        If offset < 0 OrElse length < 0 OrElse offset > data.Length - length Then
            Throw New InvalidDataException("The TZX block extends beyond the end of the file.")
        End If
    End Sub

    ''' <summary>
    ''' Jump, call and select targets must fall inside the block list.
    ''' </summary>
    Private Shared Sub ValidateBlockIndex(index As Integer, blockCount As Integer, operation As String)
        If index < 0 OrElse index >= blockCount Then
            Throw New InvalidDataException($"TZX {operation} target is outside the block list: {index.ToString()}")
        End If
    End Sub

    ''' <summary>
    ''' Little-endian unsigned 16-bit value: bytes 0x34, 0x12 give 0x1234 (4660).
    ''' </summary>
    Private Shared Function ReadUInt16(data As Byte(), offset As Integer) As Integer
        Return data(offset) Or (CInt(data(offset + 1)) << 8)
    End Function

    ''' <summary>
    ''' Two's-complement reinterpretation: 0xFFFF reads as 65535 and is returned as -1, so a jump
    ''' offset of FF FF means the previous block.
    ''' </summary>
    Private Shared Function ReadInt16(data As Byte(), offset As Integer) As Integer
        Dim value As Integer = ReadUInt16(data, offset)
        If value >= 32768 Then
            Return value - 65536
        End If
        Return value
    End Function

    ''' <summary>
    ''' Little-endian 24-bit value, at most 16,777,215, so it always fits in Integer.
    ''' </summary>
    Private Shared Function ReadUInt24(data As Byte(), offset As Integer) As Integer
        Return data(offset) Or (CInt(data(offset + 1)) << 8) Or (CInt(data(offset + 2)) << 16)
    End Function

    ''' <summary>
    ''' Little-endian 32-bit value. Callers that pass it to CInt rely on it staying within Integer
    ''' range.
    ''' </summary>
    Private Shared Function ReadUInt32(data As Byte(), offset As Integer) As UInteger
        Return data(offset) Or (CUInt(data(offset + 1)) << 8) Or
               (CUInt(data(offset + 2)) << 16) Or (CUInt(data(offset + 3)) << 24)
    End Function

    ''' <summary>
    ''' Returns a new array so callers can keep or change it without touching the source. A zero or
    ''' negative length gives an empty array.
    ''' </summary>
    Private Shared Function CopyBytes(data As Byte(), offset As Integer, length As Integer) As Byte()
        If length <= 0 Then Return Array.Empty(Of Byte)()

        Dim result(length - 1) As Byte
        Buffer.BlockCopy(data, offset, result, 0, length)
        Return result
    End Function
End Class
End Namespace
