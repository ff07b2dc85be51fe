Imports System.IO
Imports System.IO.Compression
Imports System.Text

Namespace SpectrumEmulator
''' <summary>
''' ZX Spectrum TAP and v1.x TZX transport.
''' 
''' TAP blocks are normally handed to the ROM tape routines; TAP blocks that carry a non-standard header
''' flag are rendered as standard-speed waveforms. A TAP may also be converted to an equivalent
''' standard-speed TZX for slow playback. TZX is exposed as physical waveforms: once play is active the
''' transport is purely time based.
''' </summary>
Public NotInheritable Class SpectrumTape
    ''' <summary>
    ''' Pulse widths in T-states for the standard ROM encoding: the pilot pulse, the two sync
    ''' pulses, and one half of a 0 bit and of a 1 bit. Pauses elsewhere are converted at 3500
    ''' T-states per millisecond, which puts all durations on a 3.5 MHz clock. AddDataBits emits two
    ''' equal pulses per bit, so a 0 bit lasts 1710 T-states and a 1 bit lasts 3420.
    ''' </summary>
    Private Const PilotPulse As Integer = 2168
    Private Const Sync1Pulse As Integer = 667
    Private Const Sync2Pulse As Integer = 735
    Private Const ZeroPulse As Integer = 855
    Private Const OnePulse As Integer = 1710
    ''' <summary>
    ''' Number of pilot pulses before the sync pair. AddStandardSpeedBlock uses the longer count for
    ''' blocks whose flag byte is below 128 and the shorter count otherwise. BuildTapWaveforms
    ''' always uses the longer count, because it only renders flag-0 blocks.
    ''' </summary>
    Private Const HeaderPilotCount As Integer = 8063
    Private Const DataPilotCount As Integer = 3223
    ''' <summary>
    ''' Length of the TZX file header: a seven-character signature, the 0x1A marker, then the major
    ''' and minor version bytes. The same value also serves as the fixed header size of a 0x14
    ''' payload, and as byte offset 10 in several payload reads.
    ''' </summary>
    Private Const TzxHeaderLength As Integer = 10

    ''' <summary>
    ''' Kinds of timeline step. A Pulse flips the EAR level when its duration ends. A Hold keeps the
    ''' level for its duration. A Pause is silent time, and it is also the marker used for automatic
    ''' stops and for handing a TAP block back to the ROM. SetLevel, Toggle, the two stop kinds and
    ''' Branch take no time and act when the transport enters them.
    ''' </summary>
    Private Enum SegmentMode As Byte
        Pulse
        Pause
        SetLevel
        StopTape
        StopTape48KOnly
        Hold
        Toggle
        Branch
    End Enum

    ''' <summary>
    ''' One step of the flattened tape timeline. Duration is in T-states. Level is used only by
    ''' SetLevel, and TargetSegmentIndex only by Branch. BlockNumber is the 1-based source block (a
    ''' TZX block index plus one, or a TAP list index plus one); it stays 0 on any segment that was
    ''' never tagged.
    ''' </summary>
    Private NotInheritable Class TapeSegment
        Public Duration As Long
        Public Mode As SegmentMode
        Public Level As Boolean
        Public BlockNumber As Integer
        Public TargetSegmentIndex As Integer
    End Class

    ''' <summary>
    ''' Raw TZX block as sliced by ParseTzxBlocks: the ID byte plus every byte up to the next
    ''' block's ID. For 0x16 and 0x17 the slice starts with the block's own length dword.
    ''' </summary>
    Private NotInheritable Class TzxBlock
        Public Id As Byte
        Public Payload() As Byte
    End Class

    ''' <summary>
    ''' Loop state used only while LoadTzx unrolls a tape. StartIndex is the index of the 0x24
    ''' block, and Remaining is decremented at each matching 0x25.
    ''' </summary>
    Private NotInheritable Class LoopFrame
        Public StartIndex As Integer
        Public Remaining As Integer
    End Class

    ''' <summary>
    ''' Call-sequence state used only while unrolling. Targets holds absolute block indexes.
    ''' NextTarget is the position in Targets currently being rendered. ReturnIndex is the block
    ''' that follows the 0x26 block.
    ''' </summary>
    Private NotInheritable Class CallFrame
        Public ReturnIndex As Integer
        Public Targets() As Integer
        Public NextTarget As Integer
    End Class

    ''' <summary>
    ''' Every read or write of instance state happens inside SyncLock on this object, so the
    ''' emulation thread and a UI thread can both call in. Members whose names end in Locked expect
    ''' the caller to hold it already. Properties called from inside locked members re-enter the
    ''' lock on the same thread, which Monitor allows.
    ''' </summary>
    Private ReadOnly _syncRoot As New Object()
    ''' <summary>
    ''' _segments is the whole tape as one timeline. _blocks holds the raw Spectrum blocks (TAP
    ''' blocks, or the data of TZX 0x10 and 0x11 blocks) served through TapePeekNextBlock and
    ''' TapeConsumeNextBlock. _nextBlockIndex is a zero-based index into _blocks.
    ''' </summary>
    Private ReadOnly _segments As New List(Of TapeSegment)()
    Private ReadOnly _blocks As New List(Of Byte())()
    Private _nextBlockIndex As Integer

    Private _loaded As Boolean
    Private _playing As Boolean
    Private _isTzx As Boolean
    Private _fileName As String = ""
    ''' <summary>
    ''' For a TAP this equals the number of blocks read. For a TZX it counts each rendered 0x10 or
    ''' 0x11 block, and a block that is rendered several times by a loop is counted each time.
    ''' </summary>
    Private _blockCount As Integer

    ''' <summary>
    ''' Parallel directory of TZX blocks: entry i describes block i + 1. The ID list feeds
    ''' IsNextTzxBlockStandardSpeed. Despite its name, _selectedTzxBlockNumber also holds the
    ''' 1-based selected block for a TAP.
    ''' </summary>
    Private ReadOnly _tzxBlockDescriptions As New List(Of String)()
    Private ReadOnly _tzxBlockIds As New List(Of Byte)()
    Private _selectedTzxBlockNumber As Integer = 1

    ''' <summary>
    ''' _segmentIndex and _segmentRemaining mark the current step and the T-states left in it.
    ''' _transportPosition is the tape time played so far. _startTState is the CPU T-state that
    ''' corresponds to position zero, so position = tState - _startTState. A value of -1 in either
    ''' T-state field means "re-anchor on the next call". _lastTState timestamps zero-duration level
    ''' changes.
    ''' </summary>
    Private _segmentIndex As Integer
    Private _segmentRemaining As Long
    Private _earLevel As Boolean
    Private _lastTState As Long = -1L
    Private _startTState As Long = -1L
    Private _transportPosition As Long
    ''' <summary>
    ''' Automatic stop state. The pending flag and block number are armed by
    ''' ArmAutomaticStopAfterPauseIfNoLoadRequest and fired when that block's pause completes.
    ''' _automaticStopOccurred is then reported once by NotifyRomLoaderEntry.
    ''' </summary>
    Private _automaticStopAfterPausePending As Boolean
    Private _automaticStopAfterPauseBlockNumber As Integer
    Private _automaticStopOccurred As Boolean
    Private _stoppedAtExplicitTzxStop As Boolean

    Private _tapeAudioEnabled As Boolean
    Private _stop48KMode As Boolean = True
    ''' <summary>
    ''' Cap on queued audio transitions. Once the cap is reached, the oldest entry is dropped for
    ''' each new one, so a consumer that stops draining loses the start of the queue, not the newest
    ''' edges.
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

    ''' <summary>
    ''' When True, 0x2A blocks stop the motor; when False, they are passed over as zero-time steps.
    ''' This is read at playback time, so changing it affects the current tape without a reload.
    ''' </summary>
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
    ''' Turning audio off discards any queued transitions, so re-enabling it later cannot hand back
    ''' edges from earlier playback.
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
                If Not value Then _tapeAudioTransitions.Clear()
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

    ''' <summary>
    ''' True when the motor was deliberately stopped by a TZX STOP Tape block (0x20 with a zero pause,
    ''' or 0x2A in 48K mode).
    ''' </summary>
    Public ReadOnly Property IsStoppedAtExplicitTzxStop As Boolean
        Get
            SyncLock _syncRoot
                Return _stoppedAtExplicitTzxStop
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

    ''' <summary>
    ''' True when the next TAP block must be rendered as a time-accurate ZX Spectrum ROM tape
    ''' waveform instead of letting the ROM tape code run at unrealistic speed.
    ''' </summary>
    Public ReadOnly Property RequiresTapWaveform As Boolean
        Get
            ' True only for a loaded TAP whose next block starts with flag 0 and is not 19 bytes
            ' long. A 19-byte flag-0 block (flag, 17-byte ROM header, checksum) and every
            ' non-zero-flag block are left to the ROM trap. A 20-byte flag-0 block is rendered by
            ' the waveform that BuildTapWaveforms prepared.
            SyncLock _syncRoot
                If Not _loaded OrElse _isTzx OrElse _nextBlockIndex < 0 OrElse _nextBlockIndex >= _blocks.Count Then
                    Return False
                End If

                Dim block() As Byte = _blocks(_nextBlockIndex)
                Return block IsNot Nothing AndAlso block.Length > 0 AndAlso block(0) = 0 AndAlso Not (block.Length = 19)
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
    ''' Zero-based TAP block index actually being rendered by the normal-speed fast tape driver.
    ''' This differs from NextBlockIndex, which points at the following block while the current
    ''' block is being traversed.
    ''' </summary>
    Public ReadOnly Property CurrentFastBlockIndex As Integer
        Get
            SyncLock _syncRoot
                ' Returns -1 before any block has been consumed, because _nextBlockIndex starts at
                ' 0 after a load or reset.
                Return _nextBlockIndex - 1
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' 1-based TZX block number currently active on the physical transport, or 0 when unavailable.
    ''' </summary>
    Public ReadOnly Property CurrentTzxBlockNumber As Integer
        Get
            SyncLock _syncRoot
                ' Reads the tag of the current segment. A descriptive TZX block has no segments,
                ' so it is never reported here; the reported number jumps from one rendering block
                ' to the next.
                If Not _isTzx OrElse _segmentIndex < 0 OrElse _segmentIndex >= _segments.Count Then
                    Return 0
                End If
                Return _segments(_segmentIndex).BlockNumber
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Latest 1-based TZX block number known to be selected. During active playback this follows
    ''' the waveform; while the transport is off it keeps the last selected block.
    ''' </summary>
    Public ReadOnly Property SelectedTzxBlockNumber As Integer
        Get
            SyncLock _syncRoot
                ' This getter writes the field. Each read during TZX playback copies the current
                ' segment's block into the stored selection, so the value survives after the motor
                ' stops. Locked members such as MoveToAdjacentTapeBlock call this getter to
                ' refresh the selection before using it.
                If _playing AndAlso _isTzx AndAlso _segmentIndex >= 0 AndAlso _segmentIndex < _segments.Count Then
                    _selectedTzxBlockNumber = _segments(_segmentIndex).BlockNumber
                End If
                Return _selectedTzxBlockNumber
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Human-readable name of the latest selected/current TZX block, or an empty string.
    ''' </summary>
    Public ReadOnly Property SelectedTzxBlockDescription As String
        Get
            SyncLock _syncRoot
                If Not _isTzx OrElse _selectedTzxBlockNumber < 1 OrElse
                   _selectedTzxBlockNumber > _tzxBlockDescriptions.Count Then
                    Return ""
                End If
                Return _tzxBlockDescriptions(_selectedTzxBlockNumber - 1)
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Format-independent view of the tape position used by D)eck. For TZX this is its 1-based
    ''' selected/current block number; for TAP this is the next TAP data block to be played.
    ''' </summary>
    Public ReadOnly Property SelectedTapeBlockNumber As Integer
        Get
            SyncLock _syncRoot
                ' Both branches clamp to 1..count. For example, a stored selection of 0 on a
                ' 5-block TAP reports 1, and 9 reports 5. For a TAP the stored value is whatever
                ' TapeConsumeNextBlock, the TAP hand-back in AdvanceToPositionLocked, or
                ' MoveToAdjacentTapeBlock last wrote.
                If Not _loaded OrElse _blockCount <= 0 Then Return 0
                If _isTzx Then
                    Return Math.Max(1, Math.Min(SelectedTzxBlockNumber, _tzxBlockDescriptions.Count))
                End If
                Return Math.Max(1, Math.Min(_selectedTzxBlockNumber, _blockCount))
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property SelectedTapeBlockDescription As String
        Get
            SyncLock _syncRoot
                If Not _loaded Then Return ""
                If _isTzx Then
                    If _selectedTzxBlockNumber < 1 OrElse _selectedTzxBlockNumber > _tzxBlockDescriptions.Count Then
                        Return ""
                    End If
                    Return _tzxBlockDescriptions(_selectedTzxBlockNumber - 1)
                End If
                ' Uses the same clamp as SelectedTapeBlockNumber, then converts to a zero-based
                ' index. With no blocks, Max(1, Min(n, 0)) gives 1, which fails the range test and
                ' yields an empty string.
                Dim block As Integer = Math.Max(1, Math.Min(_selectedTzxBlockNumber, _blocks.Count))
                If block < 1 OrElse block > _blocks.Count Then Return ""
                Return DescribeTapBlock(_blocks(block - 1))
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Number of selectable blocks in the loaded playable tape. For TZX this counts every block,
    ''' descriptive ones included. For TAP this is the number of raw TAP data blocks, matching the
    ''' TAP loader diagnostics.
    ''' </summary>
    Public ReadOnly Property TapeBlockCount As Integer
        Get
            SyncLock _syncRoot
                ' A TAP counts raw blocks, headers included. A TZX counts every directory entry,
                ' including descriptive blocks and any STOP block that LoadTzx appended.
                Return If(_isTzx, _tzxBlockDescriptions.Count, _blockCount)
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property TzxBlockCount As Integer
        Get
            SyncLock _syncRoot
                Return If(_isTzx, _tzxBlockDescriptions.Count, 0)
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Resolves the 1-based TZX block number active at a ROM loader entry. While the transport sits
    ''' in a block's trailing pause, the block that follows the pause is reported instead.
    ''' </summary>
    Public Function GetTzxBlockNumberForLoaderEntry() As Integer
        SyncLock _syncRoot
            ' Resolves the block number at a loader entry. If the transport sits in a Pause, it
            ' scans forward for the first segment tagged with a different block. For example, if
            ' block 3's pause is followed directly by block 5's segments (block 4 is a text block
            ' with none), it returns 5. If no later segment differs, it returns the pause's own
            ' block.
            If Not _isTzx OrElse _segmentIndex < 0 OrElse _segmentIndex >= _segments.Count Then Return 0

            Dim currentSegment As TapeSegment = _segments(_segmentIndex)
            If currentSegment.Mode = SegmentMode.Pause Then
                For i As Integer = _segmentIndex + 1 To _segments.Count - 1
                    If _segments(i).BlockNumber <> currentSegment.BlockNumber Then
                        Return _segments(i).BlockNumber
                    End If
                Next
            End If
            Return currentSegment.BlockNumber
        End SyncLock
    End Function

    ''' <summary>
    ''' True when the next TZX block, skipping purely descriptive blocks, is an ordinary standard-speed
    ''' ID 16 block.
    ''' </summary>
    Public Function IsNextTzxBlockStandardSpeed(completedBlockNumber As Integer) As Boolean
        SyncLock _syncRoot
            If Not _isTzx OrElse _tzxBlockIds.Count = 0 Then Return False
            ' completedBlockNumber is 1-based, so used as a zero-based index it already points at
            ' the following block. For example, completed block 2 starts the scan at index 2,
            ' which is block 3.
            Dim index As Integer = Math.Max(0, completedBlockNumber)
            Do While index < _tzxBlockIds.Count
                Dim id As Byte = _tzxBlockIds(index)
                index += 1
                Select Case id
                    ' Stop, jump, loop, call, return and select blocks make the next data block
                    ' unpredictable, so the answer is False.
                    Case &H20, &H23, &H24, &H25, &H26, &H27, &H28, &H2A
                        Return False
                    Case &H10
                        Return True
                    ' Descriptive blocks, including 0x2B signal level, fall through this empty
                    ' case and the scan continues with the next ID. Any ID not listed, such as
                    ' 0x11 or 0x14, ends the scan with False.
                    Case &H21, &H22, &H2B, &H30, &H31, &H32, &H33, &H34, &H35, &H39, &H5A
                    Case Else
                        Return False
                End Select
            Loop
            Return False
        End SyncLock
    End Function

    ''' <summary>
    ''' Call on every genuine ROM loader trap. Cancels any pending automatic stop and returns True once
    ''' when an automatic stop has occurred, so that play can resume.
    ''' </summary>
    Public Function NotifyRomLoaderEntry(tState As Long) As Boolean
        ' Clearing the pending stop first means a loader that arrives before the armed pause has
        ' finished keeps the tape running. The occurred flag is reset as it is reported, so one
        ' automatic stop yields True exactly once.
        SyncLock _syncRoot
            _automaticStopAfterPausePending = False
            _automaticStopAfterPauseBlockNumber = 0
            If _automaticStopOccurred Then
                _automaticStopOccurred = False
                Return True
            End If
            Return False
        End SyncLock
    End Function

    ''' <summary>
    ''' Clears the occurred flag as well, so a later NotifyRomLoaderEntry reports False even if a
    ''' stop had already fired.
    ''' </summary>
    Public Sub CancelAutomaticStopAfterPause()
        SyncLock _syncRoot
            _automaticStopAfterPausePending = False
            _automaticStopAfterPauseBlockNumber = 0
            _automaticStopOccurred = False
        End SyncLock
    End Sub

    ''' <summary>
    ''' Arms an automatic stop at the end of the pause that follows the completed block, when the next
    ''' block is a standard-speed block. If that pause has already passed, the tape stops at once.
    ''' </summary>
    Public Sub ArmAutomaticStopAfterPauseIfNoLoadRequest(completedBlockNumber As Integer, tState As Long)
        SyncLock _syncRoot
            ' Requires a playing TZX, a valid 1-based block, and a standard-speed 0x10 block as
            ' the next data block; otherwise nothing is armed.
            If Not _loaded OrElse Not _isTzx OrElse Not _playing OrElse completedBlockNumber < 1 OrElse
               Not IsNextTzxBlockStandardSpeed(completedBlockNumber) Then Return

            Dim pauseIndex As Integer = -1
            ' The loop does not exit at the first match, so the last Pause tagged with the block
            ' wins. This matters when a loop rendered the block several times.
            For i As Integer = 0 To _segments.Count - 1
                If _segments(i).BlockNumber = completedBlockNumber AndAlso _segments(i).Mode = SegmentMode.Pause Then
                    pauseIndex = i
                End If
            Next
            If pauseIndex < 0 Then Return

            _automaticStopAfterPausePending = True
            _automaticStopAfterPauseBlockNumber = completedBlockNumber
            ' If playback is already beyond that pause (for example, the pause is segment 500 and
            ' the transport is at 520), the stop happens immediately and is marked as occurred. If
            ' the transport is at or before the pause, the stop stays pending for
            ' AdvanceToPositionLocked.
            If _segmentIndex > pauseIndex Then
                _automaticStopAfterPausePending = False
                _automaticStopAfterPauseBlockNumber = 0
                _automaticStopOccurred = True
                _playing = False
                _lastTState = -1L
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The TZX signature decides the format whatever the extension. A .tzx name without the
    ''' signature still goes to LoadTzx, which rejects it. Any parse exception leaves the currently
    ''' loaded tape untouched, because only CommitLoadedTape replaces state.
    ''' </summary>
    Public Sub TapeLoad(filename As String)
        If String.IsNullOrWhiteSpace(filename) Then
            Throw New ArgumentException("A TAP or TZX filename must be supplied.", NameOf(filename))
        End If
        If Not File.Exists(filename) Then
            Throw New FileNotFoundException("Tape file not found.", filename)
        End If

        ' LooksLikeTzxFile opens the file a second time here, before the full read.
        If LooksLikeTzxFile(filename) OrElse
           String.Equals(Path.GetExtension(filename), ".tzx", StringComparison.OrdinalIgnoreCase) Then
            LoadTzx(File.ReadAllBytes(filename), filename)
            Return
        End If

        Dim tapBlocks As New List(Of Byte())()
        Dim tapCount As Integer = 0
        LoadTap(filename, tapBlocks, tapCount)
        CommitLoadedTape(BuildTapWaveformSegments(tapBlocks), tapBlocks, tapCount, False, filename,
                         Nothing)
    End Sub

    ''' <summary>
    ''' Converts a TAP file on disk into a TZX file without touching the loaded tape. Each TAP block
    ''' becomes a 0x10 block with a 1000 ms pause.
    ''' </summary>
    Public Sub SaveTapAsTzx(tapFilename As String, tzxFilename As String)
        If String.IsNullOrWhiteSpace(tapFilename) Then
            Throw New ArgumentException("A TAP filename must be supplied.", NameOf(tapFilename))
        End If
        If String.IsNullOrWhiteSpace(tzxFilename) Then
            Throw New ArgumentException("A TZX filename must be supplied.", NameOf(tzxFilename))
        End If
        If Not File.Exists(tapFilename) Then
            Throw New FileNotFoundException("TAP file not found.", tapFilename)
        End If

        Dim tapBlocks As New List(Of Byte())()
        Dim tapCount As Integer = 0
        LoadTap(tapFilename, tapBlocks, tapCount)
        File.WriteAllBytes(tzxFilename, BuildStandardSpeedTzx(tapBlocks))
    End Sub

    ''' <summary>
    ''' Going through TZX means every block, including 19-byte headers and 0xFF data blocks, is
    ''' played as a timed waveform instead of being served to the ROM trap. The tape name gets a
    ''' suffix so the mode is visible.
    ''' </summary>
    Public Sub TapeLoadSlowTap(filename As String)
        If String.IsNullOrWhiteSpace(filename) Then
            Throw New ArgumentException("A TAP filename must be supplied.", NameOf(filename))
        End If
        If Not File.Exists(filename) Then
            Throw New FileNotFoundException("Tape file not found.", filename)
        End If

        Dim tapBlocks As New List(Of Byte())()
        Dim tapCount As Integer = 0
        LoadTap(filename, tapBlocks, tapCount)

        Dim tzxBytes() As Byte = BuildStandardSpeedTzx(tapBlocks)
        LoadTzx(tzxBytes, filename & " [slow TAP]")
    End Sub

    ''' <summary>
    ''' The directory is built outside the lock, then every field is swapped under a single lock, so
    ''' readers see either the old tape or the new one.
    ''' </summary>
    Private Sub CommitLoadedTape(segments As List(Of TapeSegment), blocks As List(Of Byte()), count As Integer,
                                  tzx As Boolean, tapeName As String,
                                  tzxBlocks As List(Of TzxBlock))
        Dim descriptions As New List(Of String)()
        Dim ids As New List(Of Byte)()

        If tzx AndAlso tzxBlocks IsNot Nothing Then
            For Each block As TzxBlock In tzxBlocks
                descriptions.Add(DescribeTzxBlock(block))
                ids.Add(block.Id)
            Next

            ' Keep the directory and block-ID list aligned for deterministic navigation.
            If ids.Count < descriptions.Count Then ids.Add(&H20)
        End If

        SyncLock _syncRoot
            _segments.Clear()
            _segments.AddRange(segments)
            _blocks.Clear()
            _blocks.AddRange(blocks)
            _loaded = True
            _playing = False
            _isTzx = tzx
            _fileName = tapeName
            _blockCount = count
            _tzxBlockDescriptions.Clear()
            _tzxBlockDescriptions.AddRange(descriptions)
            _tzxBlockIds.Clear()
            _tzxBlockIds.AddRange(ids)
            ' AndAlso binds tighter than OrElse, so this reads (tzx AndAlso descriptions.Count >
            ' 0) OrElse count > 0. The selection is 1 when anything is selectable, otherwise 0.
            _selectedTzxBlockNumber = If(tzx AndAlso descriptions.Count > 0 OrElse count > 0, 1, 0)
            ' The rewind also sets _nextBlockIndex to 0 and enters the first segment, so any
            ' leading zero-time level changes are already applied before the first PLAY.
            ResetPositionLocked()
        End SyncLock
    End Sub

    Private Shared Function BuildTapWaveformSegments(blocks As List(Of Byte())) As List(Of TapeSegment)
        Dim segments As New List(Of TapeSegment)()
        BuildTapWaveforms(blocks, segments)
        Return segments
    End Function

    ''' <summary>
    ''' Writes a TZX 1.20 header (signature, 0x1A, major 1, minor 20), then one 0x10 block per TAP
    ''' block: a 1000 ms pause word, a length word, and the block bytes unchanged. BinaryWriter
    ''' stores the words little-endian, as TZX requires. A TAP length is read as 16 bits, so it
    ''' always fits the length word.
    ''' </summary>
    Private Shared Function BuildStandardSpeedTzx(blocks As List(Of Byte())) As Byte()
        Using output As New MemoryStream()
            Using writer As New BinaryWriter(output, Encoding.ASCII, leaveOpen:=True)
                writer.Write(Encoding.ASCII.GetBytes("ZXTape!"))
                writer.Write(CByte(&H1A))
                writer.Write(CByte(1))
                writer.Write(CByte(20))
                For Each block As Byte() In blocks
                    If block Is Nothing Then Continue For
                    writer.Write(CByte(&H10))
                    writer.Write(CUShort(1000))
                    writer.Write(CUShort(block.Length))
                    writer.Write(block)
                Next
            End Using
            Return output.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Only the first eight bytes are compared; a file shorter than a full header is rejected. Any
    ''' I/O error returns False, so TapeLoad falls back to the extension test and then to TAP
    ''' parsing.
    ''' </summary>
    Private Shared Function LooksLikeTzxFile(tapeFile As String) As Boolean
        Try
            Using stream As New FileStream(tapeFile, FileMode.Open, FileAccess.Read, FileShare.Read)
                If stream.Length < TzxHeaderLength Then Return False
                Dim header(8) As Byte
                If stream.Read(header, 0, header.Length) < header.Length Then Return False
                Return Encoding.ASCII.GetString(header, 0, 7) = "ZXTape!" AndAlso header(7) = &H1A
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' payloadLength excludes the flag byte and the checksum. A 19-byte block with flag 0 therefore
    ''' has 17, and its type byte at index 1 picks the label; for example, type 3 gives "CODE header
    ''' (19-byte ROM block)".
    ''' </summary>
    Private Shared Function DescribeTapBlock(block() As Byte) As String
        If block Is Nothing OrElse block.Length = 0 Then Return "Empty TAP block"
        If block.Length = 1 Then Return "Fragmented TAP block (1 byte)"

        Dim flag As Byte = block(0)
        Dim payloadLength As Integer = Math.Max(0, block.Length - 2)
        If flag = 0 Then
            If payloadLength = 17 Then
                Dim headerType As String = "header"
                Select Case block(1)
                    Case 0 : headerType = "BASIC header"
                    Case 1 : headerType = "numeric array header"
                    Case 2 : headerType = "character array header"
                    Case 3 : headerType = "CODE header"
                End Select
                Return headerType & " (19-byte ROM block)"
            End If
            Return "Non-standard header/descriptor (" & payloadLength.ToString() & " bytes)"
        ElseIf flag = &HFF Then
            Return "Data block (" & payloadLength.ToString() & " bytes)"
        End If

        Return "Custom block, flag &H" & flag.ToString("X2") & " (" & payloadLength.ToString() & " bytes)"
    End Function

    ''' <summary>
    ''' Renders only the blocks that RequiresTapWaveform would accept, using ROM timings, the long
    ''' pilot, 8 bits in the last byte and a 1000 ms pause. The pause is always present, and
    ''' AdvanceToPositionLocked uses it to hand control back to the ROM. Tagging with i + 1 lets
    ''' TapeStart find the waveform from _nextBlockIndex + 1.
    ''' </summary>
    Private Shared Sub BuildTapWaveforms(blocks As List(Of Byte()), segments As List(Of TapeSegment))
        For i As Integer = 0 To blocks.Count - 1
            Dim block() As Byte = blocks(i)
            If block Is Nothing OrElse block.Length = 0 OrElse block(0) <> 0 OrElse block.Length = 19 Then Continue For

            Dim beforeCount As Integer = segments.Count
            Dim pilotCount As Integer = HeaderPilotCount
            AddTapeDataWaveform(segments, block, PilotPulse, Sync1Pulse, Sync2Pulse, ZeroPulse, OnePulse,
                                pilotCount,
                                1000, 8)
            For j As Integer = beforeCount To segments.Count - 1
                segments(j).BlockNumber = i + 1
            Next
        Next
    End Sub

    ''' <summary>
    ''' A TAP file is a run of little-endian 16-bit lengths, each followed by that many bytes. A
    ''' zero length adds an empty block. A stray single byte, or a length running past the end,
    ''' throws before anything is committed.
    ''' </summary>
    Private Shared Sub LoadTap(tapeFile As String, blocks As List(Of Byte()), ByRef count As Integer)
        Using stream As New FileStream(tapeFile, FileMode.Open, FileAccess.Read, FileShare.Read)
            Using reader As New BinaryReader(stream)
                While stream.Position < stream.Length
                    If stream.Length - stream.Position < 2 Then
                        Throw New InvalidDataException("The TAP file ends with an incomplete block length.")
                    End If
                    Dim blockLength As Integer = reader.ReadUInt16()
                    If blockLength > stream.Length - stream.Position Then
                        Throw New InvalidDataException("A TAP block extends beyond the end of the file.")
                    End If
                    Dim data() As Byte = reader.ReadBytes(blockLength)
                    If data.Length <> blockLength Then
                        Throw New EndOfStreamException("Unexpected end of TAP block.")
                    End If
                    blocks.Add(data)
                    count += 1
                End While
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The flow is: validate the header, slice the blocks, make sure the tape ends in a STOP, walk
    ''' the control flow to flatten every rendered block into one segment list, then commit. Throws
    ''' for a bad header, a newer major version, an empty tape or a malformed block.
    ''' </summary>
    Private Sub LoadTzx(data() As Byte, tapeName As String)
        Dim segments As New List(Of TapeSegment)()
        Dim blocks As New List(Of Byte())()
        Dim count As Integer = 0

        If data.Length < TzxHeaderLength OrElse
           Not String.Equals(Encoding.ASCII.GetString(data, 0, 7), "ZXTape!", StringComparison.Ordinal) OrElse data(7) <> &H1A Then
            Throw New InvalidDataException("The file is not a valid TZX tape image.")
        End If

        Dim major As Integer = data(8)
        Dim minor As Integer = data(9)
        ' Only the major version is checked, so any 1.x minor version is accepted.
        If major > 1 Then
            Throw New NotSupportedException("TZX major version " & major.ToString() & "." & minor.ToString("00") &
                                            " is newer than the supported v1.x format.")
        End If

        Dim tzxBlocks As List(Of TzxBlock) = ParseTzxBlocks(data)
        If tzxBlocks.Count = 0 Then Throw New InvalidDataException("The TZX contains no blocks.")

        ' A tape that does not already end with a STOP block gets one appended, so that playback stops
        ' the motor at the end. A final standard-speed block loses its trailing pause.
        Dim lastBlock As TzxBlock = tzxBlocks(tzxBlocks.Count - 1)
        ' A tape already ends in a stop if its last block is 0x2A, or 0x20 with a zero pause.
        ' Otherwise a two-byte all-zero 0x20 block is appended; it decodes as a zero pause, is
        ' rendered as StopTape, and appears in the directory as "STOP Tape".
        If Not (lastBlock.Id = &H2A OrElse (lastBlock.Id = &H20 AndAlso lastBlock.Payload IsNot Nothing AndAlso
                                            lastBlock.Payload.Length >= 2 AndAlso ReadUInt16(lastBlock.Payload, 0) = 0)) Then
            If lastBlock.Id = &H10 AndAlso lastBlock.Payload IsNot Nothing AndAlso lastBlock.Payload.Length >= 4 Then
                ' Zeroing the final 0x10 block's pause word, in the shared block object, means its
                ' data is followed directly by the appended stop.
                lastBlock.Payload(0) = 0
                lastBlock.Payload(1) = 0
            End If
            tzxBlocks.Add(New TzxBlock() With {.Id = &H20, .Payload = New Byte(1) {}})
        End If

        Dim iterations As Integer = 0
        ' Bounds the unrolling work. For example, 3 blocks allow 10000 steps and 50 blocks allow
        ' 100000. Separately, a single block may be visited at most 4096 times, which catches a
        ' self-targeting jump quickly.
        Dim maxIterations As Integer = Math.Max(10000, tzxBlocks.Count * 2000)
        Dim blockIndex As Integer = 0
        Dim loops As New Stack(Of LoopFrame)()
        Dim calls As New Stack(Of CallFrame)()
        Dim visits(tzxBlocks.Count - 1) As Integer
        Dim blockStarts As New Dictionary(Of Integer, Integer)()

        ' The walk ends normally when blockIndex runs past the last block, or when a backward jump
        ' is turned into a Branch.
        While blockIndex >= 0 AndAlso blockIndex < tzxBlocks.Count
            iterations += 1
            If iterations > maxIterations Then
                Throw New InvalidDataException("The TZX control-flow graph exceeded the safety limit; " &
                                               "a jump/loop/call sequence is probably malformed or infinite.")
            End If
            visits(blockIndex) += 1
            If visits(blockIndex) > 4096 Then
                Throw New InvalidDataException("The TZX control-flow graph revisited one block too many times.")
            End If

            ' Reaching an already rendered top-level block outside any loop or call sequence is
            ' represented as a zero-duration branch back to its waveform, rather than adding the same
            ' segments again.
            If loops.Count = 0 AndAlso calls.Count = 0 AndAlso blockStarts.ContainsKey(blockIndex) Then
                ' Example: blocks 1-5 are rendered and block 6 jumps back to block 2 outside any
                ' loop or call. Instead of repeating segments forever, a zero-time Branch to block
                ' 2's first segment is added and the walk stops. Playback then cycles, and
                ' EnterCurrentSegmentLocked guards against cycles that contain no time.
                segments.Add(New TapeSegment() With {
                    .Duration = 0L,
                    .Mode = SegmentMode.Branch,
                    .TargetSegmentIndex = blockStarts(blockIndex),
                    .BlockNumber = blockIndex + 1
                })
                Exit While
            End If
            ' Records where a block's first rendering starts. For a block that yields no segments,
            ' this is the index where the next rendered segments begin.
            If Not blockStarts.ContainsKey(blockIndex) Then blockStarts.Add(blockIndex, segments.Count)

            Dim block As TzxBlock = tzxBlocks(blockIndex)
            Dim blockSegmentStart As Integer = segments.Count
            Dim advance As Boolean = True
            Select Case block.Id
                Case &H10
                    AddStandardSpeedBlock(segments, blocks, block.Payload, count)
                Case &H11
                    AddTurboSpeedBlock(segments, blocks, block.Payload, count)
                Case &H12
                    EnsurePayloadLength(block, 4)
                    ' 0x12 is a pure tone: a 16-bit pulse width and a 16-bit pulse count. A zero
                    ' width or count adds nothing.
                    Dim pulseLength As Integer = ReadUInt16(block.Payload, 0)
                    Dim pulses As Integer = ReadUInt16(block.Payload, 2)
                    AddPureTone(segments, pulseLength, pulses)
                Case &H13
                    EnsurePayloadLength(block, 1)
                    ' 0x13 has a pulse-count byte followed by that many 16-bit widths; the second
                    ' length check covers the whole list.
                    Dim pulseCount As Integer = block.Payload(0)
                    EnsurePayloadLength(block, 1 + pulseCount * 2)
                    For i As Integer = 0 To pulseCount - 1
                        AddPulse(segments, ReadUInt16(block.Payload, 1 + i * 2))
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
                    EnsurePayloadLength(block, 2)
                    Dim pauseMs As Integer = ReadUInt16(block.Payload, 0)
                    ' A zero pause is TZX's "stop the tape". Otherwise milliseconds become
                    ' T-states; for example, 1000 ms gives 3,500,000.
                    If pauseMs = 0 Then
                        AddStopTape(segments)
                    Else
                        AddPause(segments, pauseMs * 3500L)
                    End If
                Case &H23
                    EnsurePayloadLength(block, 2)
                    ' Offsets are signed and relative to the jump block itself. For example,
                    ' offset -2 at index 7 lands on index 5. An offset of 0 targets the jump
                    ' itself, and the visit limit then throws.
                    Dim offset As Integer = ReadInt16(block.Payload, 0)
                    Dim target As Integer = blockIndex + offset
                    ValidateBlockIndex(target, tzxBlocks.Count, "jump")
                    blockIndex = target
                    advance = False
                Case &H24
                    EnsurePayloadLength(block, 2)
                    Dim repetitions As Integer = ReadUInt16(block.Payload, 0)
                    If repetitions = 0 Then Throw New InvalidDataException("TZX loop count cannot be zero.")
                    ' The body between this block and the matching 0x25 is rendered Remaining
                    ' times. With 3 repetitions, the first two 0x25 visits decrement to 2 and then
                    ' 1 and jump back to StartIndex + 1. The third decrements to 0, pops the frame
                    ' and falls through.
                    loops.Push(New LoopFrame() With {.StartIndex = blockIndex, .Remaining = repetitions})
                Case &H25
                    If loops.Count = 0 Then Throw New InvalidDataException("TZX loop end encountered without a matching loop start.")
                    Dim frame As LoopFrame = loops.Peek()
                    frame.Remaining -= 1
                    If frame.Remaining > 0 Then
                        blockIndex = frame.StartIndex + 1
                        advance = False
                    Else
                        loops.Pop()
                    End If
                Case &H26
                    EnsurePayloadLength(block, 2)
                    Dim targetCount As Integer = ReadUInt16(block.Payload, 0)
                    EnsurePayloadLength(block, 2 + targetCount * 2)
                    If targetCount <= 0 Then Throw New InvalidDataException("TZX call sequence contains no targets.")
                    Dim targetIndexes(targetCount - 1) As Integer
                    For i As Integer = 0 To targetCount - 1
                        ' Each call target is relative to the 0x26 block. Every target is checked
                        ' before the frame is pushed, then rendering starts at the first target.
                        Dim relativeOffset As Integer = ReadInt16(block.Payload, 2 + i * 2)
                        targetIndexes(i) = blockIndex + relativeOffset
                        ValidateBlockIndex(targetIndexes(i), tzxBlocks.Count, "call")
                    Next
                    calls.Push(New CallFrame() With {
                        .ReturnIndex = blockIndex + 1,
                        .Targets = targetIndexes,
                        .NextTarget = 0
                    })
                    blockIndex = targetIndexes(0)
                    advance = False
                Case &H27
                    If calls.Count = 0 Then Throw New InvalidDataException("TZX return block encountered without a matching call sequence.")
                    Dim frame As CallFrame = calls.Peek()
                    ' At each 0x27 the next listed target is rendered. After the last one the
                    ' frame is popped and the walk resumes at the block after the 0x26.
                    frame.NextTarget += 1
                    If frame.NextTarget < frame.Targets.Length Then
                        blockIndex = frame.Targets(frame.NextTarget)
                        advance = False
                    Else
                        calls.Pop()
                        blockIndex = frame.ReturnIndex
                        advance = False
                    End If
                Case &H28
                    EnsurePayloadLength(block, 3)
                    ' The length word must match the rest of the payload exactly. Only the first
                    ' option's offset is used, so the tape always follows option one with no user
                    ' choice.
                    Dim selectLength As Integer = ReadUInt16(block.Payload, 0)
                    If selectLength <> block.Payload.Length - 2 Then
                        Throw New InvalidDataException("TZX select block length does not match its payload.")
                    End If
                    Dim optionCount As Integer = block.Payload(2)
                    If optionCount <= 0 Then Throw New InvalidDataException("TZX select block contains no options.")
                    Dim firstOffset As Integer = 3
                    EnsurePayloadLength(block, firstOffset + 3)
                    Dim offset As Integer = ReadInt16(block.Payload, firstOffset)
                    Dim optionLength As Integer = block.Payload(firstOffset + 2)
                    EnsurePayloadLength(block, firstOffset + 3 + optionLength)
                    Dim targetIndex As Integer = blockIndex + offset
                    ValidateBlockIndex(targetIndex, tzxBlocks.Count, "select")
                    blockIndex = targetIndex
                    advance = False
                Case &H2A
                    EnsurePayloadLength(block, 4)
                    ' The payload must be four zero bytes. The stop it produces acts only while
                    ' Stop48KMode is True.
                    If ReadUInt32(block.Payload, 0) <> 0UI Then
                        Throw New InvalidDataException("TZX 0x2A stop block has an invalid length.")
                    End If
                    AddStopTape48KOnly(segments)
                Case &H2B
                    EnsurePayloadLength(block, 5)
                    If ReadUInt32(block.Payload, 0) <> 1UI Then
                        Throw New InvalidDataException("TZX 0x2B signal-level block has an invalid length.")
                    End If
                    ' Sets an absolute EAR level at zero cost in time. Values other than 0 and 1
                    ' are rejected.
                    Dim level As Byte = block.Payload(4)
                    If level > 1 Then Throw New InvalidDataException("TZX 0x2B signal level must be 0 or 1.")
                    AddSetLevel(segments, level <> 0)
                Case &H16, &H17
                    If block.Id = &H16 Then
                        AddDeprecatedC64RomBlock(segments, block.Payload)
                    Else
                        AddDeprecatedC64TurboBlock(segments, block.Payload)
                    End If
                ' Descriptive blocks render nothing. They still occupy a block number, because
                ' numbering follows blockIndex and not the count of rendered blocks.
                Case &H21, &H22, &H30, &H31, &H32, &H33, &H34, &H35, &H39, &H40, &H5A
                Case Else
                    Throw New NotSupportedException("TZX block type 0x" & block.Id.ToString("X2") &
                                                    " is not supported by the Spectrum tape transport.")
            End Select
            ' Segments only come from cases that leave blockIndex unchanged, so blockIndex + 1 is
            ' the number of the block that produced them. A block rendered again by a loop or call
            ' retags its new copies with the same number.
            If segments.Count > blockSegmentStart Then
                Dim blockNumber As Integer = blockIndex + 1
                For i As Integer = blockSegmentStart To segments.Count - 1
                    segments(i).BlockNumber = blockNumber
                Next
            End If
            If advance Then blockIndex += 1
        End While

        ' Fails when the walk rendered nothing at all, for example when a jump skipped every data
        ' and stop block.
        If segments.Count = 0 Then Throw New InvalidDataException("The TZX contains no playable tape data.")
        CommitLoadedTape(segments, blocks, count, True, tapeName, tzxBlocks)
    End Sub

    Private Shared Function DescribeTzxBlock(block As TzxBlock) As String
        ' A missing payload is treated as empty, so each length test below is made against a real
        ' array.
        Dim payload() As Byte = If(block.Payload, Array.Empty(Of Byte)())
        Dim detail As String = ""
        Select Case block.Id
            Case &H10
                detail = DescribeStandardData(payload, 4)
                Return "Standard Speed Data Block" & If(detail.Length > 0, ": " & detail, "")
            Case &H11
                detail = DescribeStandardData(payload, 18)
                Return "Turbo Data Block" & If(detail.Length > 0, ": " & detail, "")
            Case &H12 : Return "Pure Tone"
            Case &H13 : Return "Pulse Sequence"
            Case &H14 : Return "Pure Data Block"
            Case &H15 : Return "Direct Recording"
            Case &H16 : Return "C64 ROM Type Data Block"
            Case &H17 : Return "C64 Turbo Tape Data Block"
            Case &H18 : Return "CSW Recording"
            Case &H19 : Return "Generalized Data Block"
            Case &H20
                If payload.Length >= 2 Then
                    Dim pauseMs As Integer = ReadUInt16(payload, 0)
                    Return If(pauseMs = 0, "STOP Tape", "Pause: " & pauseMs.ToString() & " ms")
                End If
                Return "Pause / STOP Tape"
            Case &H21
                Return "Group Start" & If(payload.Length > 1, ": " & DecodeTzxText(payload, 1, payload.Length - 1), "")
            Case &H22 : Return "Group End"
            Case &H23 : Return "Jump To Another Block"
            Case &H24 : Return "Loop Start" & If(payload.Length >= 2, " (" & ReadUInt16(payload, 0).ToString() & " repetitions)", "")
            Case &H25 : Return "Loop End"
            Case &H26 : Return "Call Sequence"
            Case &H27 : Return "Return From Sequence"
            Case &H28 : Return "Select Block"
            Case &H2A : Return "STOP Tape (48K only)"
            Case &H2B : Return "Set Signal Level"
            Case &H30
                Return "Text Description" & If(payload.Length > 0, ": " & DecodeTzxText(payload, 1, payload.Length - 1), "")
            Case &H31
                Return "Message" & If(payload.Length > 1, ": " & DecodeTzxText(payload, 2, payload.Length - 2), "")
            Case &H32 : Return "Archive Info"
            Case &H33 : Return "Hardware Type"
            Case &H34 : Return "Emulation Info"
            Case &H35
                If payload.Length >= 16 Then Return "Custom Info: " & DecodeTzxText(payload, 0, Math.Min(10, payload.Length))
                Return "Custom Info Block"
            Case &H39 : Return "Custom Extension Block"
            Case &H40 : Return "Snapshot Block"
            Case &H5A : Return "Glue Block"
            Case Else : Return "TZX Block 0x" & block.Id.ToString("X2")
        End Select
    End Function

    ''' <summary>
    ''' dataOffset points at the Spectrum flag byte (4 for 0x10, 18 for 0x11). A flag-0 block with a
    ''' type byte and a 10-character name is read as a ROM header; spaces and NULs are trimmed from
    ''' the name. For example, type 3 with name "SCREEN" gives "Bytes: SCREEN", and an all-blank
    ''' name gives just "Bytes".
    ''' </summary>
    Private Shared Function DescribeStandardData(payload() As Byte, dataOffset As Integer) As String
        If payload.Length <= dataOffset Then Return ""
        If payload(dataOffset) <> 0 OrElse payload.Length < dataOffset + 12 Then Return "Data"

        Dim kind As String
        Select Case payload(dataOffset + 1)
            Case 0 : kind = "Program"
            Case 1 : kind = "Number Array"
            Case 2 : kind = "Character Array"
            Case 3 : kind = "Bytes"
            Case Else : kind = "Header"
        End Select
        Dim name As String = Encoding.ASCII.GetString(payload, dataOffset + 2, 10).Trim({" "c, ChrW(0)})
        Return If(name.Length = 0, kind, kind & ": " & name)
    End Function

    ''' <summary>
    ''' The length is clamped to the bytes available. NUL, CR and LF become spaces, so a description
    ''' always stays on one line.
    ''' </summary>
    Private Shared Function DecodeTzxText(payload() As Byte, offset As Integer, length As Integer) As String
        If payload Is Nothing OrElse offset < 0 OrElse length <= 0 OrElse offset >= payload.Length Then Return ""
        length = Math.Min(length, payload.Length - offset)
        Return Encoding.ASCII.GetString(payload, offset, length).Replace(vbNullChar, " ").Replace(vbCr, " ").Replace(vbLf, " ").Trim()
    End Function

    ''' <summary>
    ''' Slices blocks from offset 10 onward. The body length of each ID is computed from its fixed
    ''' size or from its length fields, and every read is bounds-checked. An unknown ID throws,
    ''' because there is no way to know where the next block starts. For example, a 0x10 block with
    ''' a data-length word of 19 spans 1 + 4 + 19 = 24 bytes.
    ''' </summary>
    Private Shared Function ParseTzxBlocks(data() As Byte) As List(Of TzxBlock)
        Dim blocks As New List(Of TzxBlock)()
        Dim position As Integer = TzxHeaderLength

        While position < data.Length
            Dim id As Byte = data(position)
            Dim dataOffset As Integer = position + 1
            Dim length As Integer

            Select Case id
                Case &H10
                    EnsureRaw(data, dataOffset, 4)
                    Dim dataLength As Integer = ReadUInt16(data, dataOffset + 2)
                    length = 4 + dataLength
                Case &H11
                    EnsureRaw(data, dataOffset, 18)
                    Dim dataLength As Integer = ReadUInt24(data, dataOffset + 15)
                    length = 18 + dataLength
                Case &H12
                    length = 4
                Case &H13
                    EnsureRaw(data, dataOffset, 1)
                    length = 1 + data(dataOffset) * 2
                Case &H14
                    EnsureRaw(data, dataOffset, TzxHeaderLength)
                    Dim dataLength As Integer = ReadUInt24(data, dataOffset + 7)
                    length = TzxHeaderLength + dataLength
                Case &H15
                    EnsureRaw(data, dataOffset, 8)
                    Dim dataLength As Integer = ReadUInt24(data, dataOffset + 5)
                    length = 8 + dataLength
                Case &H16
                    EnsureRaw(data, dataOffset, 4)
                    ' For 0x16 and 0x17 the dword is taken as the whole body length, including the
                    ' dword itself; the C64 renderers check the payload against the same value.
                    length = CInt(ReadUInt32(data, dataOffset))
                Case &H17
                    EnsureRaw(data, dataOffset, 4)
                    length = CInt(ReadUInt32(data, dataOffset))
                Case &H18, &H19
                    EnsureRaw(data, dataOffset, 4)
                    Dim dataLength As Integer = CInt(ReadUInt32(data, dataOffset))
                    length = 4 + dataLength
                Case &H20
                    length = 2
                Case &H21
                    EnsureRaw(data, dataOffset, 1)
                    length = 1 + data(dataOffset)
                Case &H22, &H25, &H27, &H34
                    ' 0x22, 0x25 and 0x27 have no body; 0x34 has a fixed 8-byte body.
                    length = If(id = &H34, 8, 0)
                Case &H23, &H24
                    length = 2
                Case &H26
                    EnsureRaw(data, dataOffset, 2)
                    Dim groupCount As Integer = ReadUInt16(data, dataOffset)
                    length = 2 + groupCount * 2
                Case &H28
                    EnsureRaw(data, dataOffset, 3)
                    Dim selectLength As Integer = ReadUInt16(data, dataOffset)
                    length = 2 + selectLength
                Case &H2A
                    length = 4
                Case &H2B
                    length = 5
                Case &H30
                    EnsureRaw(data, dataOffset, 1)
                    length = 1 + data(dataOffset)
                Case &H31
                    EnsureRaw(data, dataOffset, 2)
                    length = 2 + data(dataOffset + 1)
                Case &H32
                    EnsureRaw(data, dataOffset, 2)
                    length = 2 + ReadUInt16(data, dataOffset)
                Case &H33
                    EnsureRaw(data, dataOffset, 1)
                    length = 1 + data(dataOffset) * 3
                Case &H35
                    EnsureRaw(data, dataOffset, 20)
                    Dim customLength As Integer = CInt(ReadUInt32(data, dataOffset + 16))
                    length = 20 + customLength
                Case &H39
                    EnsureRaw(data, dataOffset, 4)
                    Dim customLength As UInteger = ReadUInt32(data, dataOffset)
                    If customLength > Integer.MaxValue - 4 Then Throw New InvalidDataException(
                        "TZX 0x39 extension length is too large at offset " & position.ToString() & ".")
                    length = 4 + CInt(customLength)
                Case &H40
                    EnsureRaw(data, dataOffset, 4)
                    ' The snapshot length is the three bytes after the type byte; the body is
                    ' those four header bytes plus the snapshot.
                    Dim snapshotLength As Integer = ReadUInt24(data, dataOffset + 1)
                    length = 4 + snapshotLength
                Case &H5A
                    length = 9
                Case Else
                    Throw New NotSupportedException("TZX block type 0x" & id.ToString("X2") &
                                                    " is not supported by the parser.")
            End Select

            ' The final check covers the whole body. A zero length yields an empty payload array,
            ' because a VB upper bound of -1 creates a zero-element array.
            EnsureRaw(data, dataOffset, length)
            Dim payload(length - 1) As Byte
            If length > 0 Then Buffer.BlockCopy(data, dataOffset, payload, 0, length)
            blocks.Add(New TzxBlock() With {.Id = id, .Payload = payload})
            position = dataOffset + length
        End While

        Return blocks
    End Function

    ''' <summary>
    ''' The embedded Spectrum block is added to the byte-block list and counted, then rendered with
    ''' ROM timings. A flag byte below 128 selects the long header pilot. An empty data area renders
    ''' only the pause.
    ''' </summary>
    Private Shared Sub AddStandardSpeedBlock(segments As List(Of TapeSegment), blocks As List(Of Byte()), payload() As Byte, ByRef count As Integer)
        If payload.Length < 4 Then Throw New InvalidDataException("TZX standard-speed block is incomplete.")
        Dim pauseMs As Integer = ReadUInt16(payload, 0)
        Dim dataLength As Integer = ReadUInt16(payload, 2)
        If payload.Length <> 4 + dataLength Then Throw New InvalidDataException("TZX standard-speed block length is invalid.")

        Dim data() As Byte = CopyBytes(payload, 4, dataLength)
        blocks.Add(data)
        count += 1
        Dim pilotCount As Integer = If(data.Length > 0 AndAlso data(0) < 128, HeaderPilotCount, DataPilotCount)
        AddTapeDataWaveform(segments, data, PilotPulse, Sync1Pulse, Sync2Pulse, ZeroPulse, OnePulse,
                            pilotCount,
                            pauseMs, 8)
    End Sub

    ''' <summary>
    ''' Layout: pilot, sync1, sync2, zero and one widths, pilot count, bits used in the last byte,
    ''' pause, and a 24-bit data length at offset 15; data starts at offset 18. The pilot count
    ''' comes from the block, not from the flag byte.
    ''' </summary>
    Private Shared Sub AddTurboSpeedBlock(segments As List(Of TapeSegment), blocks As List(Of Byte()), payload() As Byte, ByRef count As Integer)
        If payload.Length < 18 Then Throw New InvalidDataException("TZX turbo block is incomplete.")
        Dim pilot As Integer = ReadUInt16(payload, 0)
        Dim sync1 As Integer = ReadUInt16(payload, 2)
        Dim sync2 As Integer = ReadUInt16(payload, 4)
        Dim zero As Integer = ReadUInt16(payload, 6)
        Dim one As Integer = ReadUInt16(payload, 8)
        Dim pulses As Integer = ReadUInt16(payload, 10)
        Dim usedBits As Integer = payload(12)
        Dim pauseMs As Integer = ReadUInt16(payload, 13)
        Dim dataLength As Integer = ReadUInt24(payload, 15)

        If usedBits < 1 OrElse usedBits > 8 Then
            Throw New InvalidDataException("TZX turbo block specifies an invalid last-byte bit count.")
        End If
        If payload.Length <> 18 + dataLength Then Throw New InvalidDataException("TZX turbo block length is invalid.")
        Dim data() As Byte = CopyBytes(payload, 18, dataLength)
        blocks.Add(data)
        count += 1
        AddTapeDataWaveform(segments, data, pilot, sync1, sync2, zero, one, pulses,
                            pauseMs, usedBits)
    End Sub

    Private Shared Sub AddPureTone(segments As List(Of TapeSegment), pulse As Integer, pulses As Integer)
        If pulse <= 0 OrElse pulses <= 0 Then Return
        For i As Integer = 1 To pulses
            AddPulse(segments, pulse)
        Next
    End Sub

    ''' <summary>
    ''' A pure-data block has no pilot or sync. Data starts right after its 10-byte header and is
    ''' not added to the byte-block list, so the ROM trap never sees it.
    ''' </summary>
    Private Shared Sub AddPureDataBlock(segments As List(Of TapeSegment), payload() As Byte)
        If payload.Length < 9 Then Throw New InvalidDataException("TZX pure-data block is incomplete.")
        Dim zero As Integer = ReadUInt16(payload, 0)
        Dim one As Integer = ReadUInt16(payload, 2)
        Dim usedBits As Integer = payload(4)
        Dim pauseMs As Integer = ReadUInt16(payload, 5)
        Dim dataLength As Integer = ReadUInt24(payload, 7)

        If usedBits < 1 OrElse usedBits > 8 Then
            Throw New InvalidDataException("TZX pure-data block specifies an invalid last-byte bit count.")
        End If
        If payload.Length <> TzxHeaderLength + dataLength Then
            Throw New InvalidDataException("TZX pure-data block length is invalid.")
        End If

        AddDataBits(segments, payload, TzxHeaderLength, dataLength, usedBits, zero, one)
        If pauseMs > 0 Then AddPause(segments, pauseMs * 3500L)
    End Sub

    ''' <summary>
    ''' Each data bit is one sample, most significant bit first. Runs of equal samples collapse into
    ''' a SetLevel plus a Hold. For example, 79 T-states per sample and bits 1,1,1,0,0 give SetLevel
    ''' high, Hold 237, SetLevel low, Hold 158.
    ''' </summary>
    Private Shared Sub AddDirectRecording(segments As List(Of TapeSegment), payload() As Byte)
        If payload.Length < 8 Then Throw New InvalidDataException("TZX direct-recording block is incomplete.")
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

        ' Only usedBits of the final byte count. For example, 3 bytes with 5 used bits give 21
        ' samples.
        Dim totalBits As Integer = If(dataLength = 0, 0, (dataLength - 1) * 8 + usedBits)
        If totalBits = 0 Then
            If pauseMs > 0 Then AddPause(segments, pauseMs * 3500L)
            Return
        End If

        Dim firstRun As Boolean = True
        Dim runSamples As Long = 0
        Dim runLevel As Boolean = False
        For bitIndex As Integer = 0 To totalBits - 1
            Dim level As Boolean = (payload(8 + bitIndex \ 8) And (1 << (7 - (bitIndex And 7)))) <> 0
            If firstRun Then
                runLevel = level
                runSamples = 1
                firstRun = False
            ElseIf level = runLevel Then
                runSamples += 1
            Else
                AddDirectRun(segments, runLevel, runSamples, tStatesPerSample)
                runLevel = level
                runSamples = 1
            End If
        Next
        AddDirectRun(segments, runLevel, runSamples, tStatesPerSample)

        If pauseMs > 0 Then AddPause(segments, pauseMs * 3500L)
    End Sub

    ''' <summary>
    ''' Sets the level at zero cost in time, then holds it for samples × T-states per sample.
    ''' Samples is a Long, so a long run does not overflow.
    ''' </summary>
    Private Shared Sub AddDirectRun(segments As List(Of TapeSegment), level As Boolean,
                                    samples As Long, tStatesPerSample As Integer)
        If samples <= 0 Then Return
        AddSetLevel(segments, level)
        AddHold(segments, samples * tStatesPerSample)
    End Sub

    ''' <summary>
    ''' Layout: a length dword (excluding itself), the pause, a 24-bit sample rate, a compression
    ''' byte (1 = raw RLE, 2 = zlib), a pulse-count dword, then the data. In the RLE stream a
    ''' non-zero byte is a pulse length in samples, and a zero byte is followed by a 32-bit length.
    ''' </summary>
    Private Shared Sub AddCswRecording(segments As List(Of TapeSegment), payload() As Byte)
        If payload.Length < 14 Then Throw New InvalidDataException("TZX CSW block is incomplete.")
        Dim blockLength As Integer = CInt(ReadUInt32(payload, 0))
        If payload.Length <> 4 + blockLength Then Throw New InvalidDataException("TZX CSW block length is invalid.")

        Dim pauseMs As Integer = ReadUInt16(payload, 4)
        Dim sampleRate As Integer = ReadUInt24(payload, 6)
        Dim compression As Byte = payload(9)
        Dim pulseCount As Integer = CInt(ReadUInt32(payload, 10))
        If sampleRate <= 0 Then Throw New InvalidDataException("TZX CSW sample rate must be greater than zero.")

        Dim compressedLength As Integer = blockLength - 10
        If compressedLength < 0 Then Throw New InvalidDataException("TZX CSW data length is invalid.")
        Dim compressed() As Byte = CopyBytes(payload, 14, compressedLength)
        Dim pulseData() As Byte = compressed

        If compression = 2 Then
            ' zlib data: a 2-byte header, then the deflate stream (its Adler-32 trailer is not read).
            Using input As New MemoryStream(compressed, 2, compressed.Length - 2, False)
                Using zlib As New DeflateStream(input, CompressionMode.Decompress)
                    Using output As New MemoryStream()
                        zlib.CopyTo(output)
                        pulseData = output.ToArray()
                    End Using
                End Using
            End Using
        ElseIf compression <> 1 Then
            Throw New NotSupportedException("TZX CSW compression type " & compression.ToString() & " is not supported.")
        End If

        Dim pos As Integer = 0
        Dim decodedPulses As Integer = 0
        While pos < pulseData.Length
            Dim pulseSamples As UInteger
            Dim stored As Byte = pulseData(pos)
            pos += 1
            If stored <> 0 Then
                pulseSamples = stored
            Else
                If pos + 4 > pulseData.Length Then Throw New InvalidDataException("TZX CSW RLE stream is truncated.")
                pulseSamples = ReadUInt32(pulseData, pos)
                pos += 4
            End If
            If pulseSamples = 0UI Then Throw New InvalidDataException("TZX CSW pulse length cannot be zero.")

            ' Samples are converted to T-states with rounding to the nearest value. For example,
            ' 20 samples at 44100 Hz give (70,000,000 + 22050) \ 44100 = 1587. A result below one
            ' T-state is raised to 1, so every pulse still takes time.
            Dim tStates As Long = (CLng(pulseSamples) * 3500000L + sampleRate \ 2) \ sampleRate
            If tStates <= 0 Then tStates = 1
            AddPulse(segments, tStates)
            decodedPulses += 1
        End While

        ' A declared count of zero skips the check; any other mismatch throws.
        If pulseCount <> 0 AndAlso pulseCount <> decodedPulses Then
            Throw New InvalidDataException("TZX CSW pulse count mismatch. Expected " & pulseCount.ToString() &
                                            ", decoded " & decodedPulses.ToString() & ".")
        End If
        If pauseMs > 0 Then AddPause(segments, pauseMs * 3500L)
    End Sub

    ''' <summary>
    ''' Layout: a length dword, the pause, then for both the pilot and the data part a symbol count
    ''' dword, a maximum pulses-per-symbol byte and an alphabet-size byte (0 meaning 256). Each
    ''' symbol-table entry is a flag byte plus that many 16-bit pulse widths.
    ''' </summary>
    Private Shared Sub AddGeneralizedData(segments As List(Of TapeSegment), payload() As Byte)
        If payload.Length < 18 Then Throw New InvalidDataException("TZX generalized-data block is incomplete.")
        Dim blockLength As Integer = CInt(ReadUInt32(payload, 0))
        If payload.Length <> 4 + blockLength Then Throw New InvalidDataException("TZX generalized-data block length is invalid.")

        Dim pauseMs As Integer = ReadUInt16(payload, 4)
        Dim totalPilotSymbols As Integer = CInt(ReadUInt32(payload, 6))
        Dim pilotPulseWidth As Integer = payload(TzxHeaderLength)
        Dim pilotAlphabet As Integer = If(payload(11) <> 0, payload(11), 256)
        Dim totalDataSymbols As Integer = CInt(ReadUInt32(payload, 12))
        Dim dataPulseWidth As Integer = payload(16)
        Dim dataAlphabet As Integer = If(payload(17) <> 0, payload(17), 256)
        Dim position As Integer = 18

        Dim pilotFlags() As Byte = Nothing
        Dim pilotPulses()() As Integer = Nothing
        If totalPilotSymbols > 0 Then
            pilotFlags = New Byte(pilotAlphabet - 1) {}
            pilotPulses = New Integer(pilotAlphabet - 1)() {}
            If pilotPulseWidth <= 0 Then Throw New InvalidDataException("TZX generalized-data block has an invalid pilot pulse width.")
            For symbol As Integer = 0 To pilotAlphabet - 1
                EnsurePayloadLengthRaw(payload, position, 1 + 2 * pilotPulseWidth,
                                      "TZX generalized pilot symbol table")
                pilotFlags(symbol) = payload(position)
                position += 1
                pilotPulses(symbol) = New Integer(pilotPulseWidth - 1) {}
                For i As Integer = 0 To pilotPulseWidth - 1
                    pilotPulses(symbol)(i) = ReadUInt16(payload, position)
                    position += 2
                Next
            Next
            ' Each pilot stream entry is a symbol byte followed by a 16-bit repetition count, so
            ' one entry can expand to thousands of pulses.
            For pilotIndex As Integer = 0 To totalPilotSymbols - 1
                EnsurePayloadLengthRaw(payload, position, 3, "TZX generalized pilot stream")
                Dim symbol As Integer = payload(position)
                Dim repetitions As Integer = ReadUInt16(payload, position + 1)
                position += 3
                If symbol < 0 OrElse symbol >= pilotAlphabet Then Throw New InvalidDataException(
                    "TZX generalized pilot symbol is out of range.")
                For i As Integer = 1 To repetitions
                    AddGeneralizedSymbol(segments, pilotFlags(symbol), pilotPulses(symbol))
                Next
            Next
        End If

        Dim dataFlags() As Byte = Nothing
        Dim dataPulses()() As Integer = Nothing
        If totalDataSymbols > 0 Then
            dataFlags = New Byte(dataAlphabet - 1) {}
            dataPulses = New Integer(dataAlphabet - 1)() {}
            If dataPulseWidth <= 0 Then Throw New InvalidDataException("TZX generalized-data block has an invalid data pulse width.")
            For symbol As Integer = 0 To dataAlphabet - 1
                EnsurePayloadLengthRaw(payload, position, 1 + 2 * dataPulseWidth,
                                      "TZX generalized data symbol table")
                dataFlags(symbol) = payload(position)
                position += 1
                dataPulses(symbol) = New Integer(dataPulseWidth - 1) {}
                For i As Integer = 0 To dataPulseWidth - 1
                    dataPulses(symbol)(i) = ReadUInt16(payload, position)
                    position += 2
                Next
            Next

            ' Data symbols are packed most significant bit first, using just enough bits for the
            ' alphabet: 2 symbols use 1 bit, 3 or 4 use 2, and 256 use 8. For example, 13 two-bit
            ' symbols need (26 + 7) \ 8 = 4 bytes.
            Dim bitsPerSymbol As Integer = BitsRequired(dataAlphabet)
            If bitsPerSymbol <= 0 Then Throw New InvalidDataException("TZX generalized data alphabet is invalid.")
            Dim streamByteCount As Integer = (bitsPerSymbol * totalDataSymbols + 7) \ 8
            EnsurePayloadLengthRaw(payload, position, streamByteCount, "TZX generalized data stream")
            Dim bitPos As Integer = 0
            For dataIndex As Integer = 0 To totalDataSymbols - 1
                Dim symbol As Integer = 0
                For bit As Integer = 0 To bitsPerSymbol - 1
                    Dim byteOffset As Integer = position + bitPos \ 8
                    Dim bitOffset As Integer = 7 - (bitPos And 7)
                    Dim value As Integer = If((payload(byteOffset) And (1 << bitOffset)) <> 0, 1, 0)
                    symbol = (symbol << 1) Or value
                    bitPos += 1
                Next
                ' This rejects values the packing allows but the alphabet lacks; with 3 symbols,
                ' for example, the 2-bit value 3.
                If symbol < 0 OrElse symbol >= dataAlphabet Then Throw New InvalidDataException(
                    "TZX generalized data symbol is out of range.")
                AddGeneralizedSymbol(segments, dataFlags(symbol), dataPulses(symbol))
            Next
        End If

        If pauseMs > 0 Then AddPause(segments, pauseMs * 3500L)
    End Sub

    ''' <summary>
    ''' Counts the bits needed to hold value - 1. For example, 4 gives 2 and 5 gives 3. A value of 1
    ''' or less gives 0, which AddGeneralizedData rejects.
    ''' </summary>
    Private Shared Function BitsRequired(value As Integer) As Integer
        If value <= 1 Then Return 0
        Dim bits As Integer = 0
        Dim maximum As Integer = value - 1
        Do While maximum > 0
            bits += 1
            maximum >>= 1
        Loop
        Return bits
    End Function

    ''' <summary>
    ''' The low two flag bits act before the pulses: 0 toggles the level, 2 forces low, 3 forces
    ''' high, and 1 leaves it alone. The pulse list ends at its first zero width, as shorter symbols
    ''' pad the table with zeros.
    ''' </summary>
    Private Shared Sub AddGeneralizedSymbol(segments As List(Of TapeSegment), flags As Byte, pulses() As Integer)
        Select Case flags And &H3
            Case 0 : AddToggle(segments)
            Case 2 : AddSetLevel(segments, False)
            Case 3 : AddSetLevel(segments, True)
        End Select
        If pulses IsNot Nothing Then
            For Each pulse In pulses
                If pulse <= 0 Then Exit For
                AddPulse(segments, pulse)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Standard layout: pilotCount pilot pulses, two sync pulses, two pulses per data bit, then the
    ''' pause. An empty block produces only the pause, with no pilot.
    ''' </summary>
    Private Shared Sub AddTapeDataWaveform(segments As List(Of TapeSegment), block() As Byte,
                                           pilot As Integer, sync1 As Integer, sync2 As Integer,
                                           zero As Integer, one As Integer, pilotCount As Integer,
                                           pauseMs As Integer, usedBits As Integer)
        If block.Length = 0 Then
            If pauseMs > 0 Then AddPause(segments, pauseMs * 3500L)
            Return
        End If
        For i As Integer = 1 To pilotCount
            AddPulse(segments, pilot)
        Next
        AddPulse(segments, sync1)
        AddPulse(segments, sync2)
        AddDataBits(segments, block, 0, block.Length, usedBits, zero, one)
        If pauseMs > 0 Then AddPause(segments, pauseMs * 3500L)
    End Sub

    ''' <summary>
    ''' Bits are taken most significant first, and only the top usedBits bits of the final byte are
    ''' sent. For example, usedBits 3 sends bits 7, 6 and 5. Each bit becomes two pulses of the zero
    ''' or one width.
    ''' </summary>
    Private Shared Sub AddDataBits(segments As List(Of TapeSegment), data() As Byte, dataOffset As Integer,
                                   byteCount As Integer, usedBits As Integer, zero As Integer, one As Integer)
        If byteCount <= 0 Then Return
        For i As Integer = 0 To byteCount - 1
            Dim value As Byte = data(dataOffset + i)
            Dim bits As Integer = If(i = byteCount - 1, usedBits, 8)
            For bit As Integer = 7 To 8 - bits Step -1
                Dim pulse As Integer = If((value And (1 << bit)) <> 0, one, zero)
                AddPulse(segments, pulse)
                AddPulse(segments, pulse)
            Next
        Next
    End Sub

    ''' <summary>
    ''' C64 ROM-type layout: pilot width and count, two syncs, two pulse widths each for a 0 and a 1
    ''' bit, trailing and end-of-record widths, bits in the last byte, pause, and a 24-bit data
    ''' length; data starts at 40. Any trailing or end-of-record width of zero is skipped.
    ''' </summary>
    Private Shared Sub AddDeprecatedC64RomBlock(segments As List(Of TapeSegment), payload() As Byte)
        If payload.Length < 40 Then Throw New InvalidDataException("TZX C64 ROM block is incomplete.")
        Dim blockLength As Integer = CInt(ReadUInt32(payload, 0))
        If payload.Length <> blockLength Then Throw New InvalidDataException("TZX C64 ROM block length is invalid.")

        Dim pilotPulseLength As Integer = ReadUInt16(payload, 4)
        Dim countDown As Integer = ReadUInt16(payload, 6)
        Dim sync1 As Integer = ReadUInt16(payload, 8)
        Dim sync2 As Integer = ReadUInt16(payload, TzxHeaderLength)
        Dim nibble11 As Integer = ReadUInt16(payload, 12)
        Dim nibble12 As Integer = ReadUInt16(payload, 14)
        Dim nibble21 As Integer = ReadUInt16(payload, 16)
        Dim nibble22 As Integer = ReadUInt16(payload, 18)
        Dim trailFinal As Integer = ReadUInt16(payload, 21)
        Dim trailInitial As Integer = ReadUInt16(payload, 23)
        Dim trail As Integer = ReadUInt16(payload, 25)
        Dim eorFinal As Integer = ReadUInt16(payload, 27)
        Dim eorInitial As Integer = ReadUInt16(payload, 29)
        Dim eorDelay As Integer = ReadUInt16(payload, 31)
        Dim usedBits As Integer = payload(33)
        Dim pauseMs As Integer = ReadUInt16(payload, 35)
        Dim dataLength As Integer = ReadUInt24(payload, 37)
        EnsurePayloadLengthRaw(payload, 40, dataLength, "TZX C64 ROM data")

        For i As Integer = 1 To countDown
            AddPulse(segments, pilotPulseLength)
        Next
        AddPulse(segments, sync1)
        AddPulse(segments, sync2)
        AddPairedData(segments, payload, 40, dataLength, usedBits, nibble11, nibble12, nibble21, nibble22)
        If trailFinal > 0 Then AddPulse(segments, trailFinal)
        If trailInitial > 0 Then AddPulse(segments, trailInitial)
        If trail > 0 Then AddPulse(segments, trail)
        If eorFinal > 0 Then AddPulse(segments, eorFinal)
        For i As Integer = 1 To eorDelay
            AddPulse(segments, eorInitial)
        Next
        If pauseMs > 0 Then AddPause(segments, pauseMs * 3500L)
    End Sub

    ''' <summary>
    ''' C64 turbo layout: zero and one widths, an additional-bits byte, a count-down repeat and
    ''' byte, bits in the last byte, a general byte, a trailing count and byte, pause, and a 24-bit
    ''' length; data starts at 22. The count-down byte is sent countDown times without additional
    ''' bits.
    ''' </summary>
    Private Shared Sub AddDeprecatedC64TurboBlock(segments As List(Of TapeSegment), payload() As Byte)
        If payload.Length < 19 Then Throw New InvalidDataException("TZX C64 turbo block is incomplete.")
        Dim blockLength As Integer = CInt(ReadUInt32(payload, 0))
        If payload.Length <> blockLength Then Throw New InvalidDataException("TZX C64 turbo block length is invalid.")

        Dim zero As Integer = ReadUInt16(payload, 4)
        Dim one As Integer = ReadUInt16(payload, 6)
        Dim additional As Byte = payload(8)
        Dim countDown As Integer = ReadUInt16(payload, 9)
        Dim countDownByte As Byte = payload(11)
        Dim usedBits As Integer = payload(12)
        Dim generalByte As Byte = payload(13)
        Dim trailingCount As Integer = ReadUInt16(payload, 14)
        Dim trailingByte As Byte = payload(16)
        Dim pauseMs As Integer = ReadUInt16(payload, 17)
        Dim dataLength As Integer = ReadUInt24(payload, 19)
        EnsurePayloadLengthRaw(payload, 22, dataLength, "TZX C64 turbo data")

        For i As Integer = 1 To countDown
            AddPairedByte(segments, countDownByte, zero, one, 8)
        Next
        AddC64DataBytes(segments, payload, 22, dataLength, usedBits, zero, one, additional, generalByte)
        For i As Integer = 1 To trailingCount
            AddC64DataBytes(segments, New Byte() {trailingByte}, 0, 1, 8, zero, one, additional, generalByte)
        Next
        If pauseMs > 0 Then AddPause(segments, pauseMs * 3500L)
    End Sub

    ''' <summary>
    ''' Unlike AddDataBits, a bit here is two pulses of different widths. The third and fourth width
    ''' arguments are used for 1 bits, and the last two for 0 bits.
    ''' </summary>
    Private Shared Sub AddPairedData(segments As List(Of TapeSegment), data() As Byte, offset As Integer,
                                     length As Integer, usedBits As Integer, zero1 As Integer, zero2 As Integer,
                                     one1 As Integer, one2 As Integer)
        For i As Integer = 0 To length - 1
            Dim value As Byte = data(offset + i)
            Dim bits As Integer = If(i = length - 1, usedBits, 8)
            For bit As Integer = 7 To 8 - bits Step -1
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

    Private Shared Sub AddPairedByte(segments As List(Of TapeSegment), value As Byte, zero As Integer, one As Integer, usedBits As Integer)
        For bit As Integer = 7 To 8 - usedBits Step -1
            Dim duration As Integer = If((value And (1 << bit)) <> 0, one, zero)
            AddPulse(segments, duration)
            AddPulse(segments, duration)
        Next
    End Sub

    Private Shared Sub AddC64DataBytes(segments As List(Of TapeSegment), data() As Byte, offset As Integer,
                                       length As Integer, usedBits As Integer, zero As Integer, one As Integer,
                                       additional As Byte, general As Byte)
        ' The additional byte packs a bit count (low two bits), whether the bits go before each
        ' byte (bit 2 clear), and their value (bit 3). For example, &H09 sends one 1 bit ahead of
        ' every data byte.
        Dim additionalBitCount As Integer = additional And 3
        Dim leading As Boolean = (additional And 4) = 0
        Dim value As Boolean = (additional And 8) <> 0
        For i As Integer = 0 To length - 1
            If additionalBitCount > 0 AndAlso leading Then AddAdditionalBits(segments, value, additionalBitCount, zero, one)
            AddPairedByte(segments, data(offset + i), zero, one,
                          If(i = length - 1, usedBits, 8))
            If additionalBitCount > 0 AndAlso Not leading Then AddAdditionalBits(segments, value, additionalBitCount, zero, one)
        Next
    End Sub

    Private Shared Sub AddAdditionalBits(segments As List(Of TapeSegment), value As Boolean, count As Integer,
                                         zero As Integer, one As Integer)
        Dim duration As Integer = If(value, one, zero)
        For i As Integer = 1 To count
            AddPulse(segments, duration)
            AddPulse(segments, duration)
        Next
    End Sub

    ''' <summary>
    ''' Non-positive widths are dropped, so zero entries in tables vanish from the timeline.
    ''' SetLevel, Toggle and the stop kinds are always added with zero duration.
    ''' </summary>
    Private Shared Sub AddPulse(segments As List(Of TapeSegment), duration As Long)
        If duration <= 0 Then Return
        segments.Add(New TapeSegment() With {.Duration = duration, .Mode = SegmentMode.Pulse})
    End Sub

    Private Shared Sub AddHold(segments As List(Of TapeSegment), duration As Long)
        If duration <= 0 Then Return
        segments.Add(New TapeSegment() With {.Duration = duration, .Mode = SegmentMode.Hold})
    End Sub

    Private Shared Sub AddPause(segments As List(Of TapeSegment), duration As Long)
        If duration <= 0 Then Return
        segments.Add(New TapeSegment() With {.Duration = duration, .Mode = SegmentMode.Pause})
    End Sub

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
    ''' Rewinds to the first segment and clears all timing and automatic-stop state. Entering the
    ''' first segment applies any leading zero-time steps; if that segment is a stop, the rewind
    ''' steps past it.
    ''' </summary>
    Private Sub ResetPositionLocked()
        _segmentIndex = 0
        _earLevel = False
        _lastTState = -1L
        _startTState = -1L
        _transportPosition = 0L
        _automaticStopAfterPausePending = False
        _automaticStopAfterPauseBlockNumber = 0
        _automaticStopOccurred = False
        _stoppedAtExplicitTzxStop = False
        _nextBlockIndex = 0
        _segmentRemaining = If(_segments.Count > 0, Math.Max(0L, _segments(0).Duration), 0L)
        EnterCurrentSegmentLocked()
    End Sub

    ''' <summary>
    ''' Applies the zero-time steps at the current index until it reaches a segment that takes time,
    ''' the end of the tape, or a stop. SetLevel and Toggle changes are timestamped at _lastTState,
    ''' or 0 when stopped. A stop steps past itself, so the next PLAY resumes after it.
    ''' </summary>
    Private Sub EnterCurrentSegmentLocked()
        ' Defends against malformed/malicious TZX files containing only zero-duration records.
        Dim hops As Integer = 0
        While _segmentIndex < _segments.Count
            hops += 1
            ' Each Branch or zero-time step costs one hop. More hops than segments (plus a margin)
            ' can only mean a cycle with no time in it, which would otherwise loop forever.
            If hops > _segments.Count + 8 Then
                Throw New InvalidDataException("Tape segment stream contains an invalid zero-duration cycle.")
            End If
            Dim current As TapeSegment = _segments(_segmentIndex)
            Select Case current.Mode
                Case SegmentMode.SetLevel
                    _earLevel = current.Level
                    If current.Duration <= 0 Then
                        RecordTapeAudioTransitionLocked(Math.Max(0L, _lastTState), _earLevel)
                    End If
                Case SegmentMode.Toggle
                    _earLevel = Not _earLevel
                    If current.Duration <= 0 Then
                        RecordTapeAudioTransitionLocked(Math.Max(0L, _lastTState), _earLevel)
                    End If
                Case SegmentMode.Branch
                    If current.TargetSegmentIndex < 0 OrElse current.TargetSegmentIndex >= _segments.Count Then Throw New InvalidDataException(
                        "TZX playback branch points outside the waveform.")
                    _segmentIndex = current.TargetSegmentIndex
                    Continue While
                Case SegmentMode.StopTape, SegmentMode.StopTape48KOnly
                    ' Every stop acts except a 48K-only stop while Stop48KMode is False; that one
                    ' falls through and is passed over like any other zero-time step.
                    If Not (current.Mode = SegmentMode.StopTape48KOnly AndAlso Not _stop48KMode) Then
                        _playing = False
                        _stoppedAtExplicitTzxStop = True
                        _lastTState = -1L
                        _segmentRemaining = 0L
                        _segmentIndex += 1
                        Return
                    End If
            End Select

            _segmentRemaining = Math.Max(0L, current.Duration)
            If _segmentRemaining > 0 Then Exit While
            _segmentIndex += 1
            If _segmentIndex < _segments.Count Then
                _segmentRemaining = Math.Max(0L, _segments(_segmentIndex).Duration)
            Else
                _segmentRemaining = 0L
                _playing = False
                _lastTState = -1L
                Return
            End If
        End While
    End Sub

    ''' <summary>
    ''' Unloads everything and rewinds. Clearing the directory also makes every TZX block property
    ''' report 0 or an empty string.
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
            _tzxBlockDescriptions.Clear()
            _selectedTzxBlockNumber = 0
            _tapeAudioTransitions.Clear()
            ResetPositionLocked()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Keeps the tape loaded but stops it, drops queued audio, and rewinds to the first segment and
    ''' the first TAP block.
    ''' </summary>
    Public Sub TapeReset()
        SyncLock _syncRoot
            _playing = False
            _tapeAudioTransitions.Clear()
            ResetPositionLocked()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Does nothing while already playing. For a TAP, starts only when the next block needs a
    ''' waveform, and restarts that block from its first segment, the pilot. For a TZX, resumes from
    ''' the saved position: with 70000 T-states played and a start at tState 1,000,000, position
    ''' zero is anchored at 930,000.
    ''' </summary>
    Public Sub TapeStart(tState As Long)
        SyncLock _syncRoot
            If Not _loaded OrElse _segments.Count = 0 OrElse _playing Then Return

            If Not _isTzx Then
                If Not RequiresTapWaveform Then Return
                ' Position the transport on the waveform of the next TAP block before activating it.
                Dim ordinaryBlock As Integer = _nextBlockIndex + 1
                Dim startSegment As Integer = -1
                For i As Integer = 0 To _segments.Count - 1
                    If _segments(i).BlockNumber = ordinaryBlock Then
                        startSegment = i
                        Exit For
                    End If
                Next
                If startSegment < 0 Then Return
                _segmentIndex = startSegment
                _segmentRemaining = Math.Max(0L, _segments(_segmentIndex).Duration)
                _transportPosition = 0L
                _startTState = -1L
                _earLevel = False
            End If

            If _segmentIndex < 0 OrElse _segmentIndex >= _segments.Count Then Return

            _playing = True
            _stoppedAtExplicitTzxStop = False
            _tapeAudioTransitions.Clear()
            _lastTState = tState
            _startTState = tState - _transportPosition
            ' A stop segment at the current index can end playback again at once, leaving _playing
            ' False.
            EnterCurrentSegmentLocked()
        End SyncLock
    End Sub

    ''' <summary>
    ''' The motor stops without advancing to tState, so _transportPosition keeps the last value
    ''' sampled and the next TapeStart resumes from there. Both stop flags are cleared, so neither
    ''' an automatic stop nor an explicit one is reported afterwards.
    ''' </summary>
    Public Sub TapeStop()
        SyncLock _syncRoot
            _playing = False
            _automaticStopAfterPausePending = False
            _automaticStopAfterPauseBlockNumber = 0
            _automaticStopOccurred = False
            _stoppedAtExplicitTzxStop = False
            _lastTState = -1L
        End SyncLock
    End Sub

    ''' <summary>
    ''' Selects an adjacent physical transport block while preserving the deck contract: the motor is
    ''' off, the tape remains mounted and the target block simply receives the next PLAY.
    ''' </summary>
    Public Function MoveToAdjacentTapeBlock(direction As Integer, tState As Long) As Boolean
        ' Only the sign of direction matters. For a TAP this moves _nextBlockIndex, so the next
        ' trap or waveform uses the chosen block; for example, selection 3 with direction +1 gives
        ' block 4 and index 3. For a TZX it parks the transport at the chosen block with the motor
        ' off.
        If direction = 0 Then Return False
        SyncLock _syncRoot
            If Not _loaded Then Return False

            If Not _isTzx Then
                If _blocks.Count = 0 Then Return False
                Dim tapTarget As Integer = SelectedTapeBlockNumber +
                                           (If(direction > 0, 1, -1))
                If tapTarget < 1 OrElse tapTarget > _blocks.Count Then Return False
                _playing = False
                _nextBlockIndex = tapTarget - 1
                _selectedTzxBlockNumber = tapTarget
                _lastTState = -1L
                _startTState = -1L
                _transportPosition = 0L
                _tapeAudioTransitions.Clear()
                Return True
            End If

            If _tzxBlockDescriptions.Count = 0 Then Return False
            Dim target As Integer = (Math.Max(1, Math.Min(SelectedTzxBlockNumber, _tzxBlockDescriptions.Count))) + (If(direction > 0, 1, -1))
            If target < 1 OrElse target > _tzxBlockDescriptions.Count Then Return False

            Dim segmentIndex As Integer = -1
            For i As Integer = 0 To _segments.Count - 1
                ' The first segment tagged at or beyond the target is used. Descriptive blocks
                ' have no segments, so the transport lands on the next block that renders. With
                ' none left, it parks past the end.
                If _segments(i).BlockNumber >= target Then
                    segmentIndex = i
                    Exit For
                End If
            Next

            _selectedTzxBlockNumber = target
            _playing = False
            _segmentIndex = If(segmentIndex >= 0, segmentIndex, _segments.Count)
            If segmentIndex >= 0 Then
                _earLevel = False
                _segmentRemaining = Math.Max(0L, _segments(_segmentIndex).Duration)
                EnterCurrentSegmentLocked()
            Else
                _segmentRemaining = 0L
            End If
            _lastTState = -1L
            _startTState = -1L
            _transportPosition = 0L
            _tapeAudioTransitions.Clear()
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' A TAP returns False here, while MoveToAdjacentTapeBlock would move it.
    ''' </summary>
    Public Function MoveToAdjacentTzxBlock(direction As Integer, tState As Long) As Boolean
        If Not IsTzx Then Return False
        Return MoveToAdjacentTapeBlock(direction, tState)
    End Function

    ''' <summary>
    ''' Unlike TapeStop, this first catches the transport up to tState, so every pulse up to the
    ''' pause point has been played and timestamped before the motor stops.
    ''' </summary>
    Public Sub TapePause(tState As Long)
        SyncLock _syncRoot
            If Not _loaded OrElse Not _playing Then Return
            If _startTState < 0 Then _startTState = tState - _transportPosition
            Dim targetPosition As Long = Math.Max(0L, tState - _startTState)
            AdvanceToPositionLocked(targetPosition, tState)
            _playing = False
            _lastTState = -1L
        End SyncLock
    End Sub

    Public Function TapePeekNextBlock() As Byte()
        SyncLock _syncRoot
            If Not _loaded OrElse _nextBlockIndex >= _blocks.Count Then Return Nothing
            Return _blocks(_nextBlockIndex)
        End SyncLock
    End Function

    ''' <summary>
    ''' Advances past the block just served. The selection becomes the new zero-based index; for
    ''' example, after the first block is consumed both values are 1.
    ''' </summary>
    Public Function TapeConsumeNextBlock() As Boolean
        SyncLock _syncRoot
            If Not _loaded OrElse _nextBlockIndex >= _blocks.Count Then Return False
            _nextBlockIndex += 1
            _selectedTzxBlockNumber = Math.Max(1, Math.Min(_nextBlockIndex, _blocks.Count))
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' 6914 bytes with flag 0xFF is a flag byte, a 6912-byte Spectrum screen and a checksum. The
    ''' first match in file order is returned as a fresh copy.
    ''' </summary>
    Public Function TapeGetFirstScreenBlockForScreenshot() As Byte()
        SyncLock _syncRoot
            If Not _loaded Then Return Nothing

            For Each block In _blocks
                If block IsNot Nothing AndAlso block.Length = 6914 AndAlso block(0) = &HFF Then
                    Return CopyBytes(block, 0, block.Length)
                End If
            Next

            Return Nothing
        End SyncLock
    End Function

    ''' <summary>
    ''' Works on a file without touching the loaded tape. It returns the raw Spectrum block bytes
    ''' (flag through checksum) of every 0x10, 0x11 and 0x14 block in file order, ignoring loops and
    ''' jumps. Blocks with an empty data area are left out.
    ''' </summary>
    Public Shared Function GetByteDataBlocksFromTzxFile(filename As String) As List(Of Byte())
        If String.IsNullOrWhiteSpace(filename) Then Throw New ArgumentException("A TZX filename must be supplied.", NameOf(filename))
        Dim data() As Byte = File.ReadAllBytes(filename)
        If data.Length < TzxHeaderLength OrElse Not String.Equals(Encoding.ASCII.GetString(data, 0, 7), "ZXTape!", StringComparison.Ordinal) OrElse data(7) <> &H1A Then
            Throw New InvalidDataException("The file is not a valid TZX tape image.")
        End If
        If data(8) > 1 Then Throw New NotSupportedException("The TZX major version is newer than the supported v1.x format.")

        Dim blocks As New List(Of Byte())()
        For Each block In ParseTzxBlocks(data)
            Dim skip As Integer
            Select Case block.Id
                Case &H10 : skip = 4
                Case &H11 : skip = 18
                Case &H14 : skip = TzxHeaderLength
                Case Else : Continue For
            End Select

            If block.Payload IsNot Nothing AndAlso block.Payload.Length > skip Then
                Dim byteLength As Integer = block.Payload.Length - skip
                Dim copy(byteLength - 1) As Byte
                Buffer.BlockCopy(block.Payload, skip, copy, 0, byteLength)
                blocks.Add(copy)
            End If
        Next

        Return blocks
    End Function

    ''' <summary>
    ''' Same file-order scan, but it returns only the first 6914-byte 0xFF block as a screen. A
    ''' payload no longer than its header gives a length that fails the test.
    ''' </summary>
    Public Shared Function GetFirstScreenBlockFromTzxFile(filename As String) As Byte()
        If String.IsNullOrWhiteSpace(filename) Then
            Throw New ArgumentException("A TZX filename must be supplied.", NameOf(filename))
        End If

        Dim data() As Byte = File.ReadAllBytes(filename)
        If data.Length < TzxHeaderLength OrElse Not String.Equals(Encoding.ASCII.GetString(data, 0, 7), "ZXTape!", StringComparison.Ordinal) OrElse
           data(7) <> &H1A Then
            Throw New InvalidDataException("The file is not a valid TZX tape image.")
        End If

        Dim major As Integer = data(8)
        Dim minor As Integer = data(9)
        If major > 1 Then
            Throw New NotSupportedException("TZX major version " & major.ToString() & "." & minor.ToString("00") &
                                            " is newer than the supported v1.x format.")
        End If

        Dim blocks As List(Of TzxBlock) = ParseTzxBlocks(data)
        For Each block In blocks
            If block.Payload Is Nothing Then Continue For
            Dim skip As Integer
            Select Case block.Id
                Case &H10
                    skip = 4
                Case &H11
                    skip = 18
                Case &H14
                    skip = TzxHeaderLength
                Case Else
                    Continue For
            End Select

            Dim screenLength As Integer = block.Payload.Length - skip
            If screenLength = 6914 AndAlso block.Payload(skip) = &HFF Then
                Dim screen(6913) As Byte
                Buffer.BlockCopy(block.Payload, skip, screen, 0, screen.Length)
                Return screen
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' TapeStart already returns early while playing, so this can be called repeatedly.
    ''' </summary>
    Public Sub TapeEnsurePlaying(tState As Long)
        TapeStart(tState)
    End Sub

    Public Function TapeGetAudioState() As Boolean
        SyncLock _syncRoot
            Return _earLevel
        End SyncLock
    End Function

    Public Function TapeGetAudioTransitionsAndClear() As SpectrumTapeAudioTransition()
        SyncLock _syncRoot
            Dim result() As SpectrumTapeAudioTransition = _tapeAudioTransitions.ToArray()
            _tapeAudioTransitions.Clear()
            Return result
        End SyncLock
    End Function

    ''' <summary>
    ''' Keeps timestamps non-decreasing. An earlier T-state is ignored, and an equal one replaces
    ''' the last entry, so only the final level at each instant survives. At the cap, RemoveAt(0)
    ''' shifts the whole list before the append.
    ''' </summary>
    Private Sub RecordTapeAudioTransitionLocked(tState As Long, state As Boolean)
        If Not _tapeAudioEnabled Then Return
        If _tapeAudioTransitions.Count > 0 Then
            Dim last As SpectrumTapeAudioTransition = _tapeAudioTransitions(_tapeAudioTransitions.Count - 1)
            If tState < last.TState Then Return
            If tState = last.TState Then
                _tapeAudioTransitions(_tapeAudioTransitions.Count - 1) = New SpectrumTapeAudioTransition(tState, state)
                Return
            End If
        End If
        If _tapeAudioTransitions.Count >= TapeAudioTransitionLimit Then _tapeAudioTransitions.RemoveAt(0)
        _tapeAudioTransitions.Add(New SpectrumTapeAudioTransition(tState, state))
    End Sub

    ''' <summary>
    ''' Re-anchors _startTState after a pause or block move, so tape time continues from
    ''' _transportPosition instead of jumping.
    ''' </summary>
    Public Sub TapeAdvanceTo(tState As Long)
        SyncLock _syncRoot
            If Not _loaded OrElse Not _playing Then Return
            If _startTState < 0 Then _startTState = tState - _transportPosition
            Dim targetPosition As Long = Math.Max(0L, tState - _startTState)
            AdvanceToPositionLocked(targetPosition, tState)
            _lastTState = tState
        End SyncLock
    End Sub

    Public Function TapeGetEarLevel(tState As Long) As Boolean
        SyncLock _syncRoot
            ' A TAP gives a level only while its next block is waveform-rendered; a ROM-trapped
            ' block reads as False. A stopped transport returns the held level without advancing.
            If Not _loaded OrElse _segments.Count = 0 OrElse (Not _isTzx AndAlso Not RequiresTapWaveform) Then Return False
            If Not _playing Then Return _earLevel
            If _startTState < 0 Then _startTState = tState - _transportPosition
            Dim targetPosition As Long = Math.Max(0L, tState - _startTState)
            AdvanceToPositionLocked(targetPosition, tState)
            _lastTState = tState
            Return _earLevel
        End SyncLock
    End Function

    ''' <summary>
    ''' Moves the transport forward to targetPosition, never backwards; an earlier target is clamped
    ''' to the current position. delta is spent across as many segments as it covers. Each completed
    ''' segment is timestamped at tState minus the delta still left. For example, with tState 1000,
    ''' delta 300 and 100 T-states left in a pulse, the flip is recorded at 800.
    ''' </summary>
    Private Sub AdvanceToPositionLocked(targetPosition As Long, tState As Long)
        If targetPosition < _transportPosition Then targetPosition = _transportPosition
        Dim delta As Long = targetPosition - _transportPosition
        _transportPosition = targetPosition

        While _segmentIndex < _segments.Count AndAlso _playing
            If _segmentRemaining <= 0 Then
                EnterCurrentSegmentLocked()
                If Not _playing OrElse _segmentIndex >= _segments.Count Then Exit While
            End If

            ' The target falls inside the current segment: only its remaining time shrinks, and
            ' the level is unchanged.
            If delta < _segmentRemaining Then
                _segmentRemaining -= delta
                Exit While
            End If

            delta -= _segmentRemaining
            Dim completedSegmentIndex As Integer = _segmentIndex
            Dim completedSegment As TapeSegment = _segments(completedSegmentIndex)
            _segmentIndex += 1
            Select Case completedSegment.Mode
                Case SegmentMode.Pulse
                    _earLevel = Not _earLevel
                    RecordTapeAudioTransitionLocked(tState - delta, _earLevel)
                Case SegmentMode.Hold
                Case SegmentMode.Pause
                    ' An armed automatic stop fires only when a pause of the armed block ends,
                    ' then stops with the next segment unentered.
                    If _automaticStopAfterPausePending AndAlso completedSegment.BlockNumber = _automaticStopAfterPauseBlockNumber Then
                        _automaticStopAfterPausePending = False
                        _automaticStopAfterPauseBlockNumber = 0
                        _automaticStopOccurred = True
                        _segmentRemaining = 0L
                        _playing = False
                        _lastTState = -1L
                        Return
                    End If
                Case SegmentMode.SetLevel
                    _earLevel = completedSegment.Level
                    RecordTapeAudioTransitionLocked(tState - delta, _earLevel)
                Case SegmentMode.StopTape, SegmentMode.StopTape48KOnly
                    ' A completed stop segment acts under the same rule as in
                    ' EnterCurrentSegmentLocked.
                    If completedSegment.Mode = SegmentMode.StopTape OrElse _stop48KMode Then
                        _segmentRemaining = 0L
                        _playing = False
                        _stoppedAtExplicitTzxStop = True
                        _lastTState = -1L
                        Return
                    End If
            End Select

            ' At the end of the tape the level drops low, the drop is recorded, and playback
            ' stops.
            If _segmentIndex >= _segments.Count Then
                _segmentRemaining = 0L
                _earLevel = False
                RecordTapeAudioTransitionLocked(tState - delta, _earLevel)
                _playing = False
                _lastTState = -1L
                Return
            End If

            _segmentRemaining = Math.Max(0L, _segments(_segmentIndex).Duration)
            ' In TAP playback, reaching the pause that follows a rendered block marks that block as
            ' consumed and hands control back to the ROM: the transport stops here.
            If Not _isTzx AndAlso _segmentIndex < _segments.Count AndAlso _segments(_segmentIndex).Mode = SegmentMode.Pause AndAlso
                _segments(_segmentIndex).BlockNumber > 0 Then
                _nextBlockIndex = Math.Max(_nextBlockIndex, _segments(_segmentIndex).BlockNumber)
                _selectedTzxBlockNumber = Math.Max(1, Math.Min(_nextBlockIndex, _blocks.Count))
                _playing = False
                _lastTState = -1L
                _segmentRemaining = 0L
                Return
            End If
            EnterCurrentSegmentLocked()
        End While
    End Sub

    Private Shared Sub EnsurePayloadLength(block As TzxBlock, minimumLength As Integer)
        If block.Payload Is Nothing OrElse block.Payload.Length < minimumLength Then
            Throw New InvalidDataException("TZX block 0x" & block.Id.ToString("X2") & " is truncated.")
        End If
    End Sub

    Private Shared Sub EnsurePayloadLengthRaw(data() As Byte, offset As Integer, length As Integer, description As String)
        ' Comparing offset with data.Length - length avoids overflow in offset + length when a
        ' huge length is read from the file.
        If offset < 0 OrElse length < 0 OrElse offset > data.Length - length Then
            Throw New InvalidDataException(description & " is truncated.")
        End If
    End Sub

    Private Shared Sub EnsureRaw(data() As Byte, offset As Integer, length As Integer)
        If offset < 0 OrElse length < 0 OrElse offset > data.Length - length Then
            Throw New InvalidDataException("The TZX block extends beyond the end of the file.")
        End If
    End Sub

    Private Shared Sub ValidateBlockIndex(index As Integer, totalBlocks As Integer, operation As String)
        If index < 0 OrElse index >= totalBlocks Then
            Throw New InvalidDataException("TZX " & operation & " target is outside the block list: " & index.ToString())
        End If
    End Sub

    Private Shared Function ReadUInt16(data() As Byte, offset As Integer) As Integer
        ' Little-endian: the low byte comes first. For example, bytes E8 03 give 1000.
        Return data(offset) Or (CInt(data(offset + 1)) << 8)
    End Function

    Private Shared Function ReadInt16(data() As Byte, offset As Integer) As Integer
        Dim value As Integer = ReadUInt16(data, offset)
        ' Two's complement for relative offsets: FE FF reads as 65534 and becomes -2.
        If value >= 32768 Then
            Return value - &H10000
        End If
        Return value
    End Function

    Private Shared Function ReadUInt24(data() As Byte, offset As Integer) As Integer
        Return data(offset) Or (CInt(data(offset + 1)) << 8) Or (CInt(data(offset + 2)) << 16)
    End Function

    Private Shared Function ReadUInt32(data() As Byte, offset As Integer) As UInteger
        ' Built in UInteger, so a top byte of 0x80 or more stays positive; callers that use CInt
        ' on very large values fail with an overflow.
        Return CUInt(data(offset)) Or (CUInt(data(offset + 1)) << 8) Or
               (CUInt(data(offset + 2)) << 16) Or (CUInt(data(offset + 3)) << 24)
    End Function

    Private Shared Function CopyBytes(data() As Byte, offset As Integer, length As Integer) As Byte()
        ' A zero or negative length returns an empty array instead of allocating, so empty data
        ' blocks come back as length-0 arrays.
        If length <= 0 Then Return Array.Empty(Of Byte)()
        Dim result(length - 1) As Byte
        Buffer.BlockCopy(data, offset, result, 0, length)
        Return result
    End Function

End Class
End Namespace
